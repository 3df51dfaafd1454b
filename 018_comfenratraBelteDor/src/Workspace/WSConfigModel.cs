/*
 * Reads and writes the workspace configuration XML, which holds a table of CAX type rows and a
 * table of workspace rows. GetCAXTypeFromFieldCollectionDefinition turns each CAX type row into a
 * CAXType. GetCAXTypesFromLocalFiles matches those types against the files that
 * GetAllFilesRecursive collects. The update methods load the parameter list through
 * LoadWorkspaceDefinition, change a field in the Workspaces table, then overwrite the file through
 * SaveWorkspaceDefinition. CreateDefaultTemplate writes a fresh file with built-in CAX types and
 * one workspace for a given work directory. Several methods catch and log exceptions and then
 * return an empty, null or false result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.Workspace
{
    public partial class WSConfigModel
    {
        // Read / Write XML
        public static string WorkspaceConfiguartionXML = "XPlmWorkspaceConfiguration.xml";
        /// <summary>
        /// Alias that SaveWorkspaceDefinition writes into the transaction envelope.
        /// </summary>
        public static string WorkspacesTransaction = "Settings";
        /// <summary>
        /// Table name that the XML_ update methods pass to getTable.
        /// </summary>
        public static string WorkspacesTable = "Workspaces";
        /// <summary>
        /// Name that CreateDefaultTemplate gives to the CAX types table it builds.
        /// </summary>
        public static string CAXTypesTable = "CAXTypes";
        public static string ContextMenuFileExtensionCaption = "NDL0011";

        /// <summary>
        /// Name of the attribute on the FileExtensions field that holds pipe-separated extension
        /// positions.
        /// </summary>
        public static string ExtensionPositionName = "ExtensionPositionsRight";

        /// <summary>
        /// 
        /// </summary>
        /// <param name="directory"></param>
        /// <param name="directoryMaxDepth"></param>
        /// <returns></returns>
        public static List<CAXType> GetCAXTypesFromLocalFiles(string directory, int directoryMaxDepth)
        {
            // Result
            List<CAXType> caxTypes = new List<CAXType>();

            // Every file in the tree is gathered once, up front. Each CAX type is then kept if at
            // least one file matches any of its extensions.
            List<CAXType> allcaxTypes = GetAllCAXTypes();
            List<string> files = new List<string>();
            // Starts at level 0 with a new list, so directories nested deeper than
            // directoryMaxDepth below the root are not searched.
            List<string> allFilesInDirectory = GetAllFilesRecursive(directory, null, 0, directoryMaxDepth);

            // Go through all cax types.
            foreach (CAXType cax in allcaxTypes)
            {
                bool caxTypeFound = false;
                // Find files with FileExtensions of CAXTypes
                foreach (string caxSpecificFileExtension in cax.FileExtensions)
                {
                    // Check if Extension Position is set. If not complete text is checked else chosen position is checked
                    if (cax.ExtensionPosition == "UNKNOWN" || string.IsNullOrWhiteSpace(cax.ExtensionPosition))
                    {
                        // With no position set, the whole path is checked case-insensitively by
                        // suffix: extension ".abc" matches "C:\w\Part.ABC".
                        if (allFilesInDirectory.Where(x => x.ToLower().EndsWith(caxSpecificFileExtension.ToLower())).ToList().Count > 0)
                        {
                            caxTypeFound = true;
                            // One matching file is enough, so the remaining extensions of this
                            // type are skipped.
                            break;
                        }

                    }
                    else
                    {
                        // A position list such as "1|2" counts dot-separated segments from the
                        // end, with 1 meaning the last segment; any listed position may match.
                        foreach (string strPos in cax.ExtensionPosition.Split('|').ToList())
                        {
                            // This method has no catch, so a non-numeric position makes
                            // Convert.ToInt32 throw straight to the caller.
                            int extensionPositionINT = Convert.ToInt32(strPos);

                            if (allFilesInDirectory.Where(x =>
                            {
                                // The full path is split, so dots in folder names also yield
                                // segments. Example with position 2 and extension ".abc":
                                // "C:\w\part.abc.3" gives ["C:\w\part", "abc", "3"], index 3 - 2 =
                                // 1 picks "abc", and ".abc" matches.
                                string[] nameParts = x.Split('.');

                                // if to long return false
                                if (extensionPositionINT > nameParts.Length)
                                {
                                    return false;
                                }
                                // Positions must be 1 or more, because only positions larger than
                                // the segment count are rejected above and 0 would index past the
                                // end.
                                if ("." + nameParts[nameParts.Length - extensionPositionINT].ToLower() == caxSpecificFileExtension.ToLower())
                                {
                                    return true;
                                }
                                return false;

                            }).ToList().Count > 0)
                            {
                                caxTypeFound = true;
                                // Leaves only the position loop; the extension loop keeps going,
                                // but the flag stays true.
                                break;
                            }
                        }
                    }




                }

                // Add to result and avoid double entries
                if (caxTypeFound)
                {
                    // Contains relies on CAXType's Equals to decide what counts as a double entry.
                    if (!caxTypes.Contains(cax))
                        caxTypes.Add(cax);
                }
            }

            return caxTypes;
        }



        /// <summary>
        /// Finds the CAXType with the given name in the CAXType definition
        /// </summary>
        /// <param name="caxTypeName"></param>
        /// <returns>CAXType</returns>
        public static CAXType GetCAXTypeFromDefinition(string caxTypeName)
        {

            // CAXType to Return
            CAXType caxType = new CAXType();


            // Returns the first row whose Name attribute equals caxTypeName exactly, case
            // included.
            try
            {
                ITable caxTypeDefinition = GetCAXTypeDefinition();

                if (caxTypeDefinition != null)
                {
                    foreach (IFieldCollection caxTypeRow in caxTypeDefinition.FieldCollectionTable)
                    {
                        // No attributes not possible there must allways the Name field exists.
                        if (caxTypeRow.Attributes != null)
                        {
                            // The name sits in the row's Attributes and not among its fields,
                            // which is why rows without Attributes are passed over.
                            string cax_Name = caxTypeRow.Attributes.getItemByName2("Name");
 

                            if (cax_Name == caxTypeName)
                            {
                                caxType = GetCAXTypeFromFieldCollectionDefinition(caxTypeRow);
                                break;
                            }

                        }
                    }
                }


            }
            catch (Exception ex)
            {
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());


            }




            // When no row matches or an error was logged, the caller gets a new default CAXType
            // rather than null. A matching row that lacks FileExtensions yields null, because the
            // converter rejects it.
            return caxType;
        }

        public static List<CAXType> GetAllCAXTypes()
        {


            // cax types
            List<CAXType> CAXTypes = new List<CAXType>();

            // Converts every row of the CAX type table, leaving out rows the converter rejects
            // with null; with no table the list stays empty.
            try
            {
                ITable caxTypeDefinition = GetCAXTypeDefinition();

                if (caxTypeDefinition != null)
                {
                    // Go throug all CAXTypes in Definition
                    foreach (object CAXTypeFieldCollection in caxTypeDefinition.FieldCollectionTable)
                    {
                        // A row that is not an IFieldCollection makes the cast throw and ends the
                        // loop; the types converted so far are still returned after the error is
                        // logged.
                        CAXType caxType = GetCAXTypeFromFieldCollectionDefinition((IFieldCollection)CAXTypeFieldCollection);

                        if (caxType != null)
                        {
                            // Avoid Double entries
                            if (!CAXTypes.Contains(caxType))
                                CAXTypes.Add(caxType);
                        }
                    }

                }


            }
            catch (Exception ex)
            {
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());

            }

            return CAXTypes;
        }

        /// <summary>
        /// Get One definition Row for a Version from XPlmWorkspaceConfiguration.xml
        /// </summary>
        /// <param name="caxTypeDefinition"></param>
        /// <returns></returns>
        private static CAXType GetCAXTypeFromFieldCollectionDefinition(IFieldCollection caxTypeDefinition)
        {

            // No attributes not possible there must allways the Name field exists.
            if (caxTypeDefinition.Attributes == null)
            {
                WorkspaceUC.DCore.Log?.WriteWarning("Missing Attributes in CAXType Definition. CAXType Skipped!");
                return null;
            }


            CAXType caxType = new CAXType();

            bool forceAppLaunch;
            // ForceApplicationLaunch is set only when the field parses as a boolean ("true" or
            // "false", in any case); otherwise the CAXType's own value stays.
            if (bool.TryParse(caxTypeDefinition.getItemByName2(nameof(CAXType.ForceApplicationLaunch)), out forceAppLaunch))
            {
                caxType.ForceApplicationLaunch = forceAppLaunch;
            }

            // The name comes from the row attributes, while ProgID and CadIdentifier are plain
            // fields; ConfigInput is set to the row itself.
            caxType.Name = caxTypeDefinition.Attributes.getItemByName2("Name");
            caxType.ProgID = caxTypeDefinition.getItemByName2("ProgID");
            caxType.ConfigInput = caxTypeDefinition;
            caxType.CadIdentifier = caxTypeDefinition.getItemByName2("CadIdentifier");


            IField fileExtensions = caxTypeDefinition.getItemByName("FileExtensions");

            // Rejecting the row here makes GetAllCAXTypes drop it and GetCAXTypeFromDefinition
            // return null for it.
            if (fileExtensions == null)
            {
                WorkspaceUC.DCore.Log?.WriteWarning("Missing Field 'FileExtensions' in CAXType Definition " + caxType.Name + ". CAXType Skipped!");
                return null;
            }

            
            // Extensions are stored lower-case, with a leading dot and without repeats:
            // "ABC|abc|Def" gives ".abc" and ".def". An empty entry, as from a trailing "|",
            // becomes ".".
            foreach (string fe in fileExtensions.StringValue.Split('|').ToList())
            {

                // Fill FileExtensions.
                if (!caxType.FileExtensions.Contains("." + fe.ToLower()))
                {
                    caxType.FileExtensions.Add("." + fe.ToLower());
                }
            }

            // The position is an attribute of the FileExtensions field, not of the row; a blank
            // value leaves ExtensionPosition untouched.
            if (fileExtensions.Attributes != null)
            {
                // Read ExtensionPosition
               string extensionPosition = fileExtensions.Attributes.getItemByName2(ExtensionPositionName);

                if (!string.IsNullOrWhiteSpace(extensionPosition))
                {
                    caxType.ExtensionPosition = extensionPosition;
                }
            }

           


            return caxType;
        }

        /// <summary>
        /// Retrieves WorkspacesparameterList row by Workspace Name that must be unique.
        /// </summary>
        /// <param name="workspaceName"></param>
        /// <returns></returns>
        public static IFieldCollection GetWorkspaceDefinition(string workspaceName)
        {

            try
            {
                // If the table is null, enumerating it throws; that error is logged like any other
                // and the method returns null.
                ITable workspacesTable = GetWorkspacesDefinition(false);




                foreach (IFieldCollection workspaceRow in workspacesTable.FieldCollectionTable)
                {

                    // Matched case-sensitively against the Name field (a field here, not an
                    // attribute as for CAX types); the first matching row is returned.
                    string Name = workspaceRow.getItemByName2("Name");

                    if (workspaceName == Name)
                    {
                        return workspaceRow;
                    }
                }

            }
            catch (Exception ex)
            {
                // Avoid Exception for NROFD cause of manipulated data
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
            }
            // Avoid Exception for NROFD cause of manipulated data
            return null;
        }




        /// <summary>
        /// Finds all files within the directory and its subdirectories, except .CLB files.
        /// </summary>
        /// <param name="directory"></param>
        /// <param name="files">Files found so far</param>
        /// <param name="recursionLevel"></param>
        /// <param name="maxRecursionDepth"></param>
        /// <returns></returns>
        public static List<string> GetAllFilesRecursive(string directory, List<string> files = null, long recursionLevel = 0, long maxRecursionDepth = 15)
        {
            // Every level appends to the one list passed down, so the return values of the nested
            // calls are not needed.
            try
            {
                // Init Structures
                if (files == null)
                {
                    files = new List<string>();
                }
                // Find files within the root directory
                files.AddRange(Directory.GetFiles(directory).ToList().Where(name => !name.EndsWith(".CLB")).ToList());

                // Safty: Prevent Stackoverflow
                if (maxRecursionDepth <= recursionLevel++)
                {
                    return files;
                }

                //find files within the directories
                foreach (string directoryItem in Directory.GetDirectories(directory))
                {
                    GetAllFilesRecursive(directoryItem, files, recursionLevel, maxRecursionDepth);

                }

                return files;
            }
            catch (Exception ex)
            {
                // An error in a subdirectory is caught in that nested call, so its siblings are
                // still searched; the files found so far are returned.
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
                return files;
            }

        }

        public static string GetDirectoryName(string path)
        {
            try
            {
                // Malformed paths that make Path.GetDirectoryName throw map to an empty string,
                // while a root path or null input still returns null.
                return Path.GetDirectoryName(path);
            }
            catch (Exception)
            {

                return "";
            }
        }



        #region Update Operations of XML 

        public static void XML_AddWorkspace(WorkspaceItem NewWorkspace)
        {
        }

        public static void XML_DeleteWorkspace(string Name)
        {
        }

        public static void XML_SetActiveWorkspace(string Name)
        {
        }

        /// <summary>
        /// Renames a Workspace
        /// </summary>
        /// <param name="oldWorkspaceName"></param>
        /// <param name="newWorkspaceName"></param>
        /// <returns></returns>
        public static bool XML_RenameWorkspace(string oldWorkspaceName, string newWorkspaceName)
        {

            // Renames the first row whose Name field equals oldWorkspaceName and rewrites the
            // whole file. If no row matches, the unchanged list is still saved and true is
            // returned.
            try
            {
                // Ini
               IParameterList paraList = LoadWorkspaceDefinition();
                ITable workspacestable = paraList.getTable(WorkspacesTable);

                if (workspacestable == null)
                {
                    WorkspaceUC.DCore.Log?.WriteError("Table " + WorkspacesTable + " not found. ");
                    return false;
                }


                // Find Workspace Index
                foreach (IFieldCollection workspaceCollection in workspacestable.FieldCollectionTable)
                {
                    IField name = workspaceCollection.getItemByName("Name");
                    if (name.StringValue == oldWorkspaceName)
                    {
                        // Only the field value changes, so the row's other fields and attributes
                        // are written back as they were.
                        name.Value = newWorkspaceName;
                        break;
                    }
                }


                SaveWorkspaceDefinition(paraList);

                return true;

            }
            catch (Exception ex)
            {

                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// Explicitly Adds CAXTypes to a Selected Workspace. The CAXType field will be overridden.
        /// </summary>
        /// <param name="caxTypes"></param>
        /// <returns></returns>
        public static bool XML_UpdateCAXTypes(string workspaceName, List<string> caxTypes)
        {

            // Follows the same load, modify and save steps as the rename; only the first row named
            // workspaceName gets its CAXTypes field replaced.
            try
            {
                // Ini
                IParameterList paraList = LoadWorkspaceDefinition();
                ITable workspacestable = paraList.getTable(WorkspacesTable);

                if (workspacestable == null)
                {
                    WorkspaceUC.DCore.Log?.WriteError("Table " + WorkspacesTable + " not found. ");
                    return false;
                }

                // Find Workspace
                foreach (IFieldCollection workspaceCollection in workspacestable.FieldCollectionTable)
                {
                    IField name = workspaceCollection.getItemByName("Name");
                    if (name.StringValue != workspaceName)
                    {
                        continue;
                    }
                    else
                    {
                        // Reset Value            
                        IField CAXTypeIField = workspaceCollection.getItemByName("CAXTypes");
                        // Cleared first, so an empty list leaves "" instead of the old value.
                        CAXTypeIField.Value = "";
                        // Joins the names with '|': for ["A","B","C"] the value becomes "A", then
                        // "A|B", then "A|B|C".
                        for (int i = 0; i < caxTypes.Count(); i++)
                        {
                            if (i == 0)
                            {
                                CAXTypeIField.Value = caxTypes[i];

                            }
                            else
                            {
                                CAXTypeIField.Value = CAXTypeIField.Value?.ToString() + "|" + caxTypes[i];
                            }
                        }

                        break;
                    }

                }


                // Safe
                SaveWorkspaceDefinition(paraList);

                return true;

            }
            catch (Exception ex)
            {

                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
                return false;
            }



        }







        #endregion

        #region Save Configuration to xml


        /// <summary>
        /// Safe helper routine
        /// </summary>
        /// <param name="paraList"></param>
        private static void SaveWorkspaceDefinition(IParameterList paraList)
        {

            // Get local xplmpath.

            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            // The target file lies in the xml folder under the root directory that the COM
            // utilities report.
            string xplmRoot = utilities.GetRootDir();

       

            // This StreamWriter constructor overwrites any existing file and writes UTF-8,
            // matching the header's declaration. Nothing is caught here, so a write failure goes
            // to the caller.
            using (StreamWriter outputFile = new StreamWriter($@"{xplmRoot}\xml\{WorkspaceConfiguartionXML}"))
            {
                // The list's XML is wrapped in an XPlm/Transaction/Import envelope with alias
                // WorkspacesTransaction, the same shape StorageService writes for the user
                // profile.
                outputFile.WriteLine(@"<?xml version=""1.0"" encoding=""UTF-8""?><XPlm>" + "\n<Transaction>\n<Aliasname>" + WorkspacesTransaction + "</Aliasname>\n" + "<Import>" + paraList.toXMLString() + "</Import></Transaction></XPlm>");

            }

        }


        /// <summary>
        /// Create the XPlmLocal Definition.
        /// </summary>
        /// <param name="xplmLocalWorkDir"></param>
        /// <param name="xplmMaxDepth"></param>
        /// <returns></returns>
        public static IFieldCollection GetXPlmLocalWorkDirWorkspaceDefintion(string xplmLocalWorkDir, long xplmMaxDepth = 15)
        {


            // Builds one workspace row. Flags and the directory image go into Attributes, while
            // Name, Directory, CAXTypes and Image are fields, which is where
            // GetWorkspaceDefinition and the XML_ update methods look for Name and CAXTypes.
            IFieldCollection newWorkspace = new CFieldCollectionClass();
            newWorkspace.Attributes = new CFieldCollectionClass();
            newWorkspace.Attributes.AddField("IsActive", true);
            // Records the depth passed in, 15 by default, the same default that
            // GetAllFilesRecursive uses.
            newWorkspace.Attributes.AddField("MaxDepth", xplmMaxDepth);
            newWorkspace.Attributes.AddField("IsXPlmLocalWorkDirectory", "true");
            // The directoryzed needs a Image
            newWorkspace.Attributes.AddField("DicretoryImage", "OpenWorkspace_transparent_32x32.png");

            // The display name is the text that GetMessage returns for this key when the row is
            // built.
            newWorkspace.AddField("Name", WorkspaceUC.DCore.FenraTraUtils.GetMessage("NDL0168"));
            newWorkspace.AddField("Directory", xplmLocalWorkDir);
            newWorkspace.AddField("CAXTypes", "ALL");
            newWorkspace.AddField("Image", "PreviewWorkspaceManager_transparent_32x32.png");


            return newWorkspace;
        }

        /// <summary>
        /// Creates XPlm Local Work Dir Template.
        /// </summary>
        /// <param name="xplmLocalWorkDir"></param>
        public static void CreateDefaultTemplate(string xplmLocalWorkDir)
        {

            // Create Parameter List
            IParameterList paraList = new CParameterListClass();

            // ##################### CAX TYPES ###################
            // Create one table
            ITable caxTypesTable = new CTableClass
            {
                Name = CAXTypesTable
            };
            // paralistWorkspaceSettings refers to the same object as paraList, so both tables end
            // up in one parameter list.
            IParameterList paralistWorkspaceSettings = paraList;
            paralistWorkspaceSettings.TableCollection.Add(caxTypesTable);


            // Create One Row for each caxType

            // -------- ALL ---- //
            IFieldCollection CAXType_ALL = new CFieldCollectionClass();
            CAXType_ALL.Attributes = new CFieldCollectionClass();
            CAXType_ALL.Attributes.AddField("Name", "All");
            // Each row keeps the type name as an attribute and its extensions as one
            // pipe-separated field without dots. The reader lowercases them and adds a dot, so "*"
            // becomes ".*".
            CAXType_ALL.AddField("FileExtensions", "*");
            caxTypesTable.FieldCollectionTable.Add(CAXType_ALL);
            // ---- SolidWorks ---- //

            IFieldCollection CAXType_SW = new CFieldCollectionClass();
            CAXType_SW.Attributes = new CFieldCollectionClass();
            CAXType_SW.Attributes.AddField("Name", "SolidWorks");
            CAXType_SW.AddField("FileExtensions", "SLDPRT|SLDASM|SLDDRW");
            caxTypesTable.FieldCollectionTable.Add(CAXType_SW);

            // ---- Solid Edge ---- //

            IFieldCollection CAXType_SE = new CFieldCollectionClass();
            CAXType_SE.Attributes = new CFieldCollectionClass();
            CAXType_SE.Attributes.AddField("Name", "SolidEdge");
            CAXType_SE.AddField("FileExtensions", "PAR|ASM");
            caxTypesTable.FieldCollectionTable.Add(CAXType_SE);

            // ---- Inventor ---- //

            IFieldCollection CAXType_INV = new CFieldCollectionClass();
            CAXType_INV.Attributes = new CFieldCollectionClass();
            CAXType_INV.Attributes.AddField("Name", "Inventor");
            CAXType_INV.AddField("FileExtensions", "IPT|IAM");
            caxTypesTable.FieldCollectionTable.Add(CAXType_INV);

            // ---- Files ---- //

            IFieldCollection CAXType_FILES = new CFieldCollectionClass();
            CAXType_FILES.Attributes = new CFieldCollectionClass();
            CAXType_FILES.Attributes.AddField("Name", "Documents");
            CAXType_FILES.AddField("FileExtensions", "PDF|TXT|DOC|DOCX");
            caxTypesTable.FieldCollectionTable.Add(CAXType_FILES);

            // ---- Viewables ---- //

            IFieldCollection CAXType_PICTURE = new CFieldCollectionClass();
            CAXType_PICTURE.Attributes = new CFieldCollectionClass();
            CAXType_PICTURE.Attributes.AddField("Name", "Viewables");
            // An extension may belong to more than one type; PDF is listed under both Documents
            // and Viewables.
            CAXType_PICTURE.AddField("FileExtensions", "PDF|PNG|BMP|TIF|JPG");
            caxTypesTable.FieldCollectionTable.Add(CAXType_PICTURE);



            // ##################### Workspaces ###################
            // Read XML files from XplmConfiguration.xml files
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();

            utilities.ReadXmlConfigurationFiles();




            // One table





            ITable workspacestable = new CTableClass();
            // Must equal WorkspacesTable, because the XML_ update methods find this table by that
            // constant.
            workspacestable.Name = "Workspaces";
            paraList.TableCollection.Add(workspacestable);


            // The new file holds only the workspace for the local work directory.
            IFieldCollection newWorkspaceXPlmWorkDir = GetXPlmLocalWorkDirWorkspaceDefintion(xplmLocalWorkDir);
            workspacestable.FieldCollectionTable.Add(newWorkspaceXPlmWorkDir);

            // Overwrites any existing configuration file, so earlier workspaces and CAX types are
            // replaced by this template.
            SaveWorkspaceDefinition(paraList);








        }

        #endregion




    }
}
