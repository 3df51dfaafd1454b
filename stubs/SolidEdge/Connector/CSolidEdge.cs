// Stand-in for the CAD side's Solid Edge connector (ProgId FenraTraSolidEdgeConnector.CSolidEdge), not the real product's:
// what the launcher (005, mode D) and the Solid Edge script engine (013) call, played on the Solid Edge stand-in
// (stubs/SolidEdge). Documents are the stand-in's text files (linked files and Name=Value custom properties);
// without a running Solid Edge (filter NotStartSolidEdge, the Revision Manager calls) the files are read directly.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using SolidEdgeFramework;
using XPlmComConnector;
using XPlmComDataTypes;

namespace XPlmSolidEdgeConnector
{
    public interface ISolidEdgeTraverseOptions
    {
        /// <summary>True: one child per occurrence; false: one child per distinct file.</summary>
        bool Components { get; set; }
        /// <summary>Levels of the result: 1 the model alone, 2 with its children, ...; -1 all.</summary>
        int Level { get; set; }
        /// <summary>True: each document gets its custom properties (structure Custom).</summary>
        bool Properties { get; set; }
        bool ShowProgressControl { get; set; }
        /// <summary>NotStartSolidEdge, SuppressInterPartRelationship, CancelBelowParts ("true").</summary>
        IFieldCollection Filter { get; set; }
    }

    public class SolidEdgeTraverseOptions : ISolidEdgeTraverseOptions
    {
        public bool Components { get; set; }
        public int Level { get; set; } = -1;
        public bool Properties { get; set; }
        public bool ShowProgressControl { get; set; }
        public IFieldCollection Filter { get; set; }
    }

    public interface ISolidEdge
    {
        void QuitRevManager();
    }

    [ComVisible(true)]
    [ProgId("FenraTraSolidEdgeConnector.CSolidEdge")]
    public class CSolidEdge : ISolidEdge, IXPlmCommonCADAdapter
    {
        private static readonly string[] DocumentExtensions = { ".par", ".psm", ".asm", ".dft" };

        public string CadIdentifier => "SolidEdge";

        /// <summary>The running Solid Edge, null when none runs.</summary>
        private static Application Running => Application.Active;

        /// <summary>The running Solid Edge, started when none runs.</summary>
        private static Application App => Application.Start();

        public bool DisplayAlerts
        {
            get { return Running?.DisplayAlerts ?? true; }
            set { App.DisplayAlerts = value; }
        }

        /// <summary>Connects to Solid Edge, starting it when it does not run.</summary>
        public bool InitSolidEdge() => App != null;

        public void Quit() => Running?.Quit();

        /// <summary>No Revision Manager process runs beside the stand-in: nothing to end.</summary>
        public void QuitRevManager()
        {
        }

        /// <summary>The add-in of that ProgId (Solid Edge's AddIn object, whose Object is the add-in's automation object), loaded if needed; null when none is installed.</summary>
        public object GetAddInObject(string progId)
        {
            try { return App.LoadAddIn(progId); }
            catch (Exception) { return null; }
        }

        public object GetActiveDocument() => Running?.ActiveDocument;

        public IXPlmDocument GetActiveDocument2()
        {
            SolidEdgeDocument document = Running?.ActiveDocument;
            return document == null ? null : GetDocument(document);
        }

        /// <summary>The document as the suite's data (ModelFullName, ModelName, ModelType, ModelDoc, ... and its custom properties).</summary>
        public IXPlmDocument GetDocument(object document)
        {
            var doc = (SolidEdgeDocument)document;
            return NewDocument(doc.FullName.Length > 0 ? doc.FullName : doc.Name, doc, 0, doc.CustomProperties, true);
        }

        public string GetFullName(object document) => ((SolidEdgeDocument)document).FullName;

        /// <summary>The open documents: full name → document; null when Solid Edge does not run.</summary>
        public IFieldCollection GetOpenDocuments2()
        {
            if (Running == null) return null;
            IFieldCollection documents = new CFieldCollectionClass();
            foreach (SolidEdgeDocument doc in Running.Documents)
                documents.AddField(doc.FullName.Length > 0 ? doc.FullName : doc.Name, doc);
            return documents;
        }

        public object Open(string fullName) => App.Documents.Open(fullName);

        /// <summary>Opens a document; read-only opens it without taking it for writing (the file keeps its state).</summary>
        public object Open2(string fullName, bool readOnly) => App.Documents.Open(fullName);

        public void Close(string fullName, bool save) => FindOpen(fullName)?.Close(save);

        public void Close2(object document, bool save) => ((SolidEdgeDocument)document).Close(save);

        public void CloseAllDocuments() => Running?.Documents.Close();

        public void Save(object document) => AsDocument(document).Save();

        /// <summary>
        /// Saves a document (object or full name; a file that is not open is read for it) under a new name. The stand-in
        /// writes every format as its own text; the PDF template flag is not used.
        /// </summary>
        public void SaveAs(object document, string targetFullName, bool pdfTemplate = false) =>
            (document as SolidEdgeDocument ?? FindOpen(Convert.ToString(document)) ?? App.Documents.Read(Convert.ToString(document))).SaveAs(targetFullName);

        public bool IsDirty(object document) => ((SolidEdgeDocument)document).Dirty;

        /// <summary>The stand-in's links are file names read with the document: there is nothing to update.</summary>
        public void UpdateModelLinks(object document)
        {
        }

        public bool GetReadOnlyState2(string fullName) => File.Exists(fullName) && new FileInfo(fullName).IsReadOnly;

        public void SetReadOnlyState2(string fullName, bool readOnly)
        {
            if (File.Exists(fullName)) new FileInfo(fullName).IsReadOnly = readOnly;
        }

        /// <summary>The template the document was made from: its custom property Template, "" without one.</summary>
        public string GetModelTemplate(object document) =>
            ((SolidEdgeDocument)document).CustomProperties.TryGetValue("Template", out string template) ? template : "";

        /// <summary>The document kind as the number of DocumentTypeConstants ("1" part, "2" draft, "3" assembly, "4" sheet metal).</summary>
        public string GetModelType3(string fullName) => ((int)TypeOf(fullName)).ToString();

        /// <summary>Files that open documents link and that are not on disk: file name → full name.</summary>
        public IFieldCollection GetMissingFiles()
        {
            IFieldCollection missing = new CFieldCollectionClass();
            if (Running == null) return missing;
            foreach (SolidEdgeDocument doc in Running.Documents)
                foreach (string file in doc.LinkedFiles.Where(f => !File.Exists(f)))
                    if (missing.getItemByName(Path.GetFileName(file)) == null) missing.AddField(Path.GetFileName(file), file);
            return missing;
        }

        /// <summary>The stand-in's documents have no preview bitmap.</summary>
        public object GetPreviewBitmap2(string fullName) => null;

        /// <summary>The custom properties (structure Custom) of the open document, else of the file.</summary>
        public IStructureCollection GetProperties2(string fullName) =>
            PropertiesStructures(FindOpen(fullName)?.CustomProperties ?? ReadFile(fullName).Properties);

        /// <summary>The custom properties (structure Custom) of the file on disk.</summary>
        public IStructureCollection GetPropertiesRevManager(string fullName) => PropertiesStructures(ReadFile(fullName).Properties);

        /// <summary>Sets custom properties (structure Custom): in the open document (which becomes dirty), else in the file.</summary>
        public void SetProperties2(string fullName, IStructureCollection properties)
        {
            SolidEdgeDocument doc = FindOpen(fullName);
            if (doc == null)
            {
                SetPropertiesRevManager(fullName, properties);
                return;
            }
            foreach (IField field in CustomFields(properties))
                doc.CustomProperties[field.Name] = field.StringValue;
            doc.Dirty = true;
        }

        /// <summary>Sets custom properties (structure Custom) in the file on disk.</summary>
        public void SetPropertiesRevManager(string fullName, IStructureCollection properties)
        {
            StandInFile file = ReadFile(fullName);
            foreach (IField field in CustomFields(properties))
                file.Properties[field.Name] = field.StringValue;
            file.Write();
        }

        /// <summary>Replaces linked files in the file on disk: each field names an old file (name or full name) and gives the new one.</summary>
        public void ReplaceReferencedDocument(string fullName, IFieldCollection replacements)
        {
            StandInFile file = ReadFile(fullName);
            for (int i = 0; i < file.Links.Count; i++)
            {
                IField field = replacements.FirstOrDefault(f => string.Equals(f.Name, file.Links[i], StringComparison.OrdinalIgnoreCase)
                                                                || string.Equals(f.Name, Path.GetFileName(file.Links[i]), StringComparison.OrdinalIgnoreCase));
                if (field != null) file.Links[i] = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(file.FullName), field.StringValue));
            }
            file.Write();
        }

        /// <summary>The structure of an open document: the model with its children (OccurrenceDispatcher = the occurrence).</summary>
        public IXPlmDocument TraverseModel(object document, ISolidEdgeTraverseOptions options)
        {
            var doc = (SolidEdgeDocument)document;
            return Traverse(doc.FullName, doc, null, 0, options);
        }

        /// <summary>The structure of a file: from the open document when Solid Edge runs, else (or with NotStartSolidEdge) from disk.</summary>
        public IXPlmDocument TraverseModel2(string fullName, ISolidEdgeTraverseOptions options)
        {
            if (!File.Exists(fullName) && FindOpen(fullName) == null) return null;
            return Traverse(Path.GetFullPath(fullName), FindOpen(fullName), null, 0, options);
        }

        public IXPlmDocument TraverseModel21(string fullName, ISolidEdgeTraverseOptions options) => TraverseModel2(fullName, options);

        /// <summary>
        /// The structure of a file as TraverseModel2, the model with the structure SelectDispatchObjects that the edge bar
        /// selects by: one field per occurrence in it, named by its structure path ("/door.asm/hinge.par"), whose value is
        /// the occurrence's document (OccurrenceDispatcher, ModelLevel).
        /// </summary>
        public IXPlmDocument TraverseModelLite(string fullName, ISolidEdgeTraverseOptions options)
        {
            IXPlmDocument model = TraverseModel2(fullName, options);
            if (model == null) return null;
            IStructure selectDispatchObjects = new CStructureClass { Name = "SelectDispatchObjects" };
            AddOccurrences(model, "", selectDispatchObjects);
            model.ParameterList.StructureCollection.Add(selectDispatchObjects);
            return model;
        }

        private static void AddOccurrences(IXPlmDocument document, string path, IStructure selectDispatchObjects)
        {
            path += "/" + document.ParameterList.FieldCollection.getItemByName2("ModelName");
            if (document.ParameterList.FieldCollection.getItemByName("OccurrenceDispatcher") != null)
                selectDispatchObjects.Add(new CFieldClass { Name = path, Value = document });
            foreach (IXPlmDocument child in document.Children)
                AddOccurrences(child, path, selectDispatchObjects);
        }

        private IXPlmDocument Traverse(string fullName, SolidEdgeDocument open, object occurrence, int level, ISolidEdgeTraverseOptions options)
        {
            StandInFile file = open == null ? ReadFile(fullName) : null;
            IDictionary<string, string> properties = open?.CustomProperties ?? file.Properties;
            IXPlmDocument result = NewDocument(fullName, open, level, properties, options.Properties);
            if (occurrence != null) result.ParameterList.FieldCollection.AddField("OccurrenceDispatcher", occurrence);
            if (options.Level >= 0 && level + 1 >= options.Level) return result;
            bool isPart = TypeOf(fullName) == DocumentTypeConstants.igPartDocument || TypeOf(fullName) == DocumentTypeConstants.igSheetMetalDocument;
            if (isPart && (FilterSet(options, "CancelBelowParts") || FilterSet(options, "SuppressInterPartRelationship"))) return result;

            var children = new List<KeyValuePair<string, object>>();
            if (open is SolidEdgeAssembly.AssemblyDocument assembly)
                foreach (SolidEdgeAssembly.Occurrence o in assembly.Occurrences)
                    children.Add(new KeyValuePair<string, object>(o.OccurrenceFileName, o));
            else
                foreach (string link in open?.LinkedFiles ?? file.Links)
                    children.Add(new KeyValuePair<string, object>(link, null));
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var child in children)
            {
                if (!options.Components && !seen.Add(child.Key)) continue;
                if (!File.Exists(child.Key) && FindOpen(child.Key) == null) continue;
                result.Children.Add(Traverse(child.Key, FindOpen(child.Key), child.Value, level + 1, options));
            }
            return result;
        }

        private static IXPlmDocument NewDocument(string fullName, SolidEdgeDocument open, int level, IDictionary<string, string> properties, bool withProperties)
        {
            IXPlmDocument doc = new CXPlmDocumentClass { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
            IFieldCollection fields = doc.ParameterList.FieldCollection;
            fields.AddField("ModelFullName", fullName);
            // an assembly's configuration file is the .cfg beside it; other documents have none
            string cfg = Path.ChangeExtension(fullName, ".cfg");
            fields.AddField("ModelCfgFullName", fullName.EndsWith(".asm", StringComparison.OrdinalIgnoreCase) && File.Exists(cfg) ? cfg : "");
            fields.AddField("ModelName", Path.GetFileName(fullName));
            fields.AddField("ModelType", ((int)(open?.Type ?? TypeOf(fullName))).ToString());
            fields.AddField("ModelLevel", level);
            if (open != null) fields.AddField("ModelDoc", open);
            if (withProperties) doc.ParameterList.StructureCollection.Add2(PropertiesStructures(properties));
            return doc;
        }

        private static IStructureCollection PropertiesStructures(IDictionary<string, string> properties)
        {
            IStructureCollection structures = new CStructureCollectionClass();
            IStructure custom = new CStructureClass { Name = "Custom" };
            foreach (var p in properties)
                custom.Add(new CFieldClass { Name = p.Key, Value = p.Value });
            structures.Add(custom);
            return structures;
        }

        private static IEnumerable<IField> CustomFields(IStructureCollection properties) =>
            (IEnumerable<IField>)properties?.getItemByName("Custom")?.FieldCollection ?? new IField[0];

        private static bool FilterSet(ISolidEdgeTraverseOptions options, string name) =>
            string.Equals(options.Filter?.getItemByName2(name), "true", StringComparison.OrdinalIgnoreCase);

        private static DocumentTypeConstants TypeOf(string fullName)
        {
            switch (Path.GetExtension(fullName ?? "").ToLowerInvariant())
            {
                case ".par": return DocumentTypeConstants.igPartDocument;
                case ".psm": return DocumentTypeConstants.igSheetMetalDocument;
                case ".asm": return DocumentTypeConstants.igAssemblyDocument;
                case ".dft": return DocumentTypeConstants.igDraftDocument;
                default: return DocumentTypeConstants.igUnknownDocument;
            }
        }

        private static SolidEdgeDocument FindOpen(string fullName)
        {
            if (Running == null || string.IsNullOrEmpty(fullName)) return null;
            string full = Path.GetFullPath(fullName);
            return Running.Documents.Cast<SolidEdgeDocument>().FirstOrDefault(d => string.Equals(d.FullName, full, StringComparison.OrdinalIgnoreCase));
        }

        private static SolidEdgeDocument AsDocument(object document) =>
            document as SolidEdgeDocument ?? FindOpen(Convert.ToString(document)) ?? throw new ArgumentException("Document not open: " + document);

        private static StandInFile ReadFile(string fullName) => new StandInFile(Path.GetFullPath(fullName));

        /// <summary>A document file of the stand-in read without Solid Edge: its linked files and custom properties.</summary>
        private sealed class StandInFile
        {
            internal StandInFile(string fullName)
            {
                FullName = fullName;
                string folder = Path.GetDirectoryName(fullName);
                foreach (string raw in File.ReadAllLines(fullName))
                {
                    string line = raw.Trim();
                    if (line.Length == 0 || line.StartsWith("#")) continue;
                    if (DocumentExtensions.Contains(Path.GetExtension(line).ToLowerInvariant()))
                        Links.Add(Path.GetFullPath(Path.Combine(folder, line.Replace('\\', Path.DirectorySeparatorChar))));
                    else if (line.Contains("="))
                        Properties[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
                }
            }

            internal string FullName { get; }
            internal List<string> Links { get; } = new List<string>();
            internal Dictionary<string, string> Properties { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            internal void Write()
            {
                var lines = new List<string> { "# Solid Edge stand-in document" };
                lines.AddRange(Properties.Select(p => p.Key + "=" + p.Value));
                lines.AddRange(Links);
                File.WriteAllLines(FullName, lines);
            }
        }
    }

    /// <summary>The creatable class of the connector.</summary>
    public class CSolidEdgeClass : CSolidEdge
    {
    }
}
