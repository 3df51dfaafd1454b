using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.Workspace
{
    /// <summary>
    /// One CAX type of XPlmWorkspaceConfiguration.xml (table CAXTypes): its file extensions (".ext", ".*" for all),
    /// the positions of the extension within a file name ("1|2", counted from the end; empty or UNKNOWN: the end
    /// of the name) and the CAD application that opens its files.
    /// </summary>
    public class CAXType
    {
        public string Name { get; set; }
        public string ProgID { get; set; }
        public string CadIdentifier { get; set; }
        public IFieldCollection ConfigInput { get; set; }
        public List<string> FileExtensions { get; set; } = new List<string>();
        public string ExtensionPosition { get; set; }
        public bool ForceApplicationLaunch { get; set; }

        /// <summary>True when the file name carries one of the extensions at one of the positions.</summary>
        internal bool Matches(string fileName)
        {
            string name = Path.GetFileName(fileName).ToLower();
            foreach (string extension in FileExtensions)
            {
                if (extension == ".*")
                    return true;
                if (ExtensionPosition == "UNKNOWN" || string.IsNullOrWhiteSpace(ExtensionPosition))
                {
                    if (name.EndsWith(extension.ToLower()))
                        return true;
                    continue;
                }
                string[] parts = name.Split('.');
                foreach (string pos in ExtensionPosition.Split('|'))
                {
                    if (int.TryParse(pos, out int p) && p >= 1 && p <= parts.Length && "." + parts[parts.Length - p] == extension.ToLower())
                        return true;
                }
            }
            return false;
        }
    }

    /// <summary>
    /// A workspace of the workspace browser, from one row of table Workspaces: fields Name, Directory, CAXTypes
    /// ("ALL": the types whose files lie in the directory, else names joined by "|"), StartupLocation;
    /// attributes IsActive, MaxDepth, IsXPlmLocalWorkDirectory. With loadDirectories it reads the directory
    /// tree and the files of each directory.
    /// </summary>
    public class WorkspaceItem
    {
        public string Name { get; set; }
        public string Directory { get; set; }
        public string StartupLocation { get; set; }
        public bool IsActive { get; set; }
        public bool IsFenraTraLocalWorkDirectory { get; set; }
        public long MaxDirectoryRecursionDepth { get; set; } = 15;
        public List<CAXType> CAXTypes { get; set; } = new List<CAXType>();
        public ObservableCollection<DirectoryItem> DirectoryItems { get; set; } = new ObservableCollection<DirectoryItem>();
        public List<DirectoryItem> DirectoryItemsFlat { get; set; } = new List<DirectoryItem>();

        public WorkspaceItem(IFieldCollection definition, WorkspaceUC owner, bool loadDirectories)
        {
            if (definition == null)
                return;
            Name = definition.getItemByName2("Name");
            Directory = definition.getItemByName2("Directory");
            StartupLocation = definition.getItemByName2("StartupLocation");
            IsActive = bool.TryParse(definition.Attributes?.getItemByName2("IsActive"), out bool active) && active;
            IsFenraTraLocalWorkDirectory = bool.TryParse(definition.Attributes?.getItemByName2("IsXPlmLocalWorkDirectory"), out bool local) && local;
            if (long.TryParse(definition.Attributes?.getItemByName2("MaxDepth"), out long depth))
                MaxDirectoryRecursionDepth = depth;

            string caxTypes = definition.getItemByName2("CAXTypes");
            if (caxTypes.Trim().ToUpper() == "ALL")
            {
                if (System.IO.Directory.Exists(Directory))
                    CAXTypes = WSConfigModel.GetCAXTypesFromLocalFiles(Directory, (int)MaxDirectoryRecursionDepth);
            }
            else
            {
                foreach (string caxTypeName in caxTypes.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    CAXType caxType = WSConfigModel.GetCAXTypeFromDefinition(caxTypeName.Trim());
                    if (!string.IsNullOrEmpty(caxType?.Name))
                        CAXTypes.Add(caxType);
                }
            }

            if (loadDirectories && System.IO.Directory.Exists(Directory))
                DirectoryItems.Add(DirectoryItem.LoadTree(Directory, this, 0));
        }
    }

    /// <summary>
    /// A directory of a workspace (LoadTree reads it and those below it, down to the workspace's MaxDepth) and, with loadFiles,
    /// the files of the workspace's CAX types in it, as the document that the files view shows: one child per file
    /// with ModelFullName, ModelName and its CAX type's CadIdentifier, ProgID and ForceApplicationLaunch.
    /// </summary>
    public class DirectoryItem
    {
        public string Directory { get; set; }
        public WorkspaceItem BelongingWorkspace { get; set; }
        public long RecursionLevel { get; set; }
        public bool IsExpanded { get; set; }
        public List<string> FilesInDirectory { get; set; } = new List<string>();
        public IXPlmDocument FilesViewInput { get; set; }

        public DirectoryItem(string directory, WorkspaceItem workspace, long recursionLevel, bool loadFiles)
        {
            Directory = directory;
            BelongingWorkspace = workspace;
            RecursionLevel = recursionLevel;
            FilesViewInput = new CXPlmDocumentClass { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
            if (!System.IO.Directory.Exists(directory))
                return;

            if (loadFiles)
            {
                foreach (string file in System.IO.Directory.GetFiles(directory).Where(f => !f.EndsWith(".CLB")).OrderBy(f => f))
                {
                    CAXType caxType = workspace.CAXTypes.FirstOrDefault(c => c.Matches(file));
                    if (caxType == null)
                        continue;
                    FilesInDirectory.Add(file);
                    IXPlmDocument fileDocument = new CXPlmDocumentClass { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
                    IFieldCollection fields = fileDocument.ParameterList.FieldCollection;
                    fields.AddField("ModelFullName", file);
                    fields.AddField("ModelName", Path.GetFileName(file));
                    fields.AddField("CadIdentifier", caxType.CadIdentifier);
                    fields.AddField("ProgID", caxType.ProgID);
                    fields.AddField("ForceApplicationLaunch", caxType.ForceApplicationLaunch.ToString());
                    FilesViewInput.Children.Add(fileDocument);
                }
            }

        }

        /// <summary>The directory with its files and the tree below it, each directory listed in the workspace's DirectoryItemsFlat.</summary>
        internal static DirectoryItem LoadTree(string directory, WorkspaceItem workspace, long recursionLevel)
        {
            DirectoryItem item = new DirectoryItem(directory, workspace, recursionLevel, true);
            workspace.DirectoryItemsFlat.Add(item);
            if (recursionLevel < workspace.MaxDirectoryRecursionDepth)
            {
                foreach (string subDirectory in System.IO.Directory.GetDirectories(directory).OrderBy(d => d))
                    LoadTree(subDirectory, workspace, recursionLevel + 1);
            }
            return item;
        }
    }
}
