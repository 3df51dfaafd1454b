/*
 * Reads add-in menu and task definitions from XML files, flattens vault command data into a named
 * table of field rows, and decides whether a CAD system must be started before a command runs.
 * GetMenu and GetTask parse each listed file under the root's xml folder. They gather every
 * ScriptEngine ProgId into the caller's list and turn each child of the language node into a
 * CPDMPMenu. IsCadStartNecessary builds the row table with GetEdmCmdDataCollection, takes a file
 * extension from each row, and matches those extensions against the configured StartCADExtensions
 * text. startCadForAddinFunctionExecution then runs the startCAD macro. The two Errorhandler
 * overloads report an exception either in a message box or as a failed task status.
 */
using EPDM.Interop.epdm;
using XPlmComConnector;
using XPlmComDataTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace PDMPAddin
{
    /// <summary>
    /// The class holds no fields, so one instance can serve any number of calls and the static
    /// error handlers need no instance at all.
    /// </summary>
    class CPDMPAddinUtilities
    {
        /// <summary>
        /// Shows ex.Message to the user. Without a vault it falls back to a plain WinForms box.
        /// With a vault it uses the vault's own message box, parented to ParentWindowHandle. That
        /// box is titled from message key PDMP0023 when _util implements IXPlmUtilities, and from a
        /// fixed text otherwise.
        /// </summary>
        public static void Errorhandler(Exception ex,IEdmVault5 vault, object _util,int ParentWindowHandle)
        { 
            if (vault == null)
            {
                MessageBox.Show(ex.Message);
            }
            else
            {
                EdmMBoxType MBoxFlags = EdmMBoxType.EdmMbt_OKOnly | EdmMBoxType.EdmMbt_Icon_Information;
                IXPlmUtilities Util = _util as IXPlmUtilities;
                if (Util != null)
                {
                    string MBoxTitle = Util.GetMessage("PDMP0023");
                    vault.MsgBox(ParentWindowHandle, ex.Message, MBoxFlags, MBoxTitle);
                }
                else
                {
                    vault.MsgBox(ParentWindowHandle, ex.Message, MBoxFlags, "Unknown error: see PDMP0023");
                }
            }
        }

        /// <summary>
        /// Marks the running task as failed, with the exception message as status text and
        /// NotificationAttachments forwarded unchanged. Task must be non-null.
        /// </summary>
        public static void Errorhandler(IEdmTaskInstance Task, Exception ex, System.Array NotificationAttachments)
        {
            Task.SetStatus(EdmTaskStatus.EdmTaskS_Failed, -1, ex.Message, NotificationAttachments, "");
        }

        /// <summary>
        /// Reads a named configuration property as a flag. A null or empty value gives false. Any
        /// other value goes through Convert.ToBoolean, which accepts only "true" or "false" in any
        /// case with surrounding spaces. Other text such as "yes" or "1" throws FormatException.
        /// </summary>
        public  bool GetEventProperty(object aUtil, string name)
        {
            try
            {
                bool res = false;
                // aUtil must implement IXPlmUtilities; otherwise the as-cast yields null and the
                // next call throws NullReferenceException.
                IXPlmUtilities Util = aUtil as IXPlmUtilities;
                string propertyValue = Util.GetProperty(name);
                if (!string.IsNullOrEmpty(propertyValue))
                {
                    res = System.Convert.ToBoolean(propertyValue);
                }
                return res;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds menu entries from the XML files named in aMenuFiles, where each field name is a
        /// file name relative to aRootDir\xml. Entries from all files are appended into one
        /// collection, in file order and then element order. Returns null when aMenuFiles is null
        /// or no file yields any entry. aProgIds is passed by ref so that a null list can be
        /// created here and handed back; it gathers distinct ProgIds across all files.
        /// </summary>
        public CPDMPMenuCollection GetMenu(object aUtil, string aRootDir, string aLanguage, ref List<string> aProgIds, IFieldCollection aMenuFiles)
        {
            try
            {
                CPDMPMenuCollection aMenuColl = null;
                object aXmlDocument = null;

                if (aMenuFiles != null)
                {
                    foreach (IField aField in aMenuFiles)
                    {
                        string sFile = aField.Name;
                        // Plain concatenation: aRootDir "C:\Addin" and file "menus.xml" give
                        // "C:\Addin\xml\menus.xml".
                        string opath = aRootDir + "\\xml\\" + sFile;
                        aXmlDocument = (aUtil as XPlmComConnector.IXPlmUtilities).DOMParse(opath);
                        // A null parse result skips only this file; the remaining files are still
                        // read.
                        if (aXmlDocument == null)
                        {
                            continue;
                        }

                        string xpath = "XPlmPDMWEAddin/Menu/";
                        string xpathScriptEngine = "XPlmPDMWEAddin/ScriptEngine";
                        string sProgId = null;
                        // The parse result must be a System.Xml.XmlDocument; any other object type
                        // throws InvalidCastException here.
                        System.Xml.XmlDocument xmlDocument = (System.Xml.XmlDocument)aXmlDocument;
                        // The language becomes the last path step, so aLanguage "en" selects
                        // XPlmPDMWEAddin/Menu/en and each language keeps its own entry list.
                        xpath += aLanguage;
                        // sProgId is reset for each file. A file without a ScriptEngine element
                        // therefore yields entries whose ScriptEngine is null, even if an earlier
                        // file named one.
                        System.Xml.XmlNode node = xmlDocument.SelectSingleNode(xpathScriptEngine);
                        if (node != null)
                        {
                            sProgId = node.InnerText;
                            if (aProgIds == null)
                            {
                                aProgIds = new List<string>();
                            }
                            // Contains compares exactly and case-sensitively, so ProgIds that
                            // differ only in case are both kept.
                            if (!aProgIds.Contains(sProgId))
                            {
                                aProgIds.Add(sProgId);
                            }
                        }

                        System.Xml.XmlNode menuNode = xmlDocument.SelectSingleNode(xpath);
                        if (menuNode != null)
                        {
                            // SelectNodes("*") returns element children only. Each one becomes one
                            // entry whatever its tag, and that tag name is stored as MenuType.
                            foreach (System.Xml.XmlNode xnode in menuNode.SelectNodes("*"))
                            {
                                CPDMPMenu aMenu = new CPDMPMenu();
                                aMenu.ScriptEngine = sProgId;
                                System.Xml.XmlAttributeCollection aAttributeCollection = xnode.Attributes;
                                string aMenuType = xnode.Name;
                                if (aAttributeCollection != null)
                                {
                                    foreach (System.Xml.XmlAttribute aMenuAttribute in aAttributeCollection)
                                    {
                                        string aName = aMenuAttribute.Name;
                                        string aValue = aMenuAttribute.Value; ;
                                        // MenuType is set inside the attribute loop, so an element
                                        // with no attributes keeps MenuType null.
                                        aMenu.MenuType = aMenuType;
                                        // Attribute names are matched exactly and unknown names
                                        // are ignored. cmdID, edmMenuFlags, toolbarButtonIndex and
                                        // toolbarImageID go through Convert.ToInt32. A value such
                                        // as "12a" throws FormatException and aborts the whole
                                        // call, including the entries already built.
                                        switch (aName)
                                        {
                                            case "cmdID":
                                                aMenu.CmdID = Convert.ToInt32(aValue);
                                                break;
                                            case "callback":
                                                aMenu.Callback = aValue;
                                                break;
                                            case "menuString":
                                                aMenu.MenuString = aValue;
                                                break;
                                            case "edmMenuFlags":
                                                aMenu.PDMPMenuFlags = Convert.ToInt32(aValue);
                                                break;
                                            case "statusBarHelp":
                                                aMenu.StatusBarHelp = aValue;
                                                break;
                                            case "toolbarToolTip":
                                                aMenu.ToolbarToolTip = aValue;
                                                break;
                                            case "toolbarButtonIndex":
                                                aMenu.ToolbarButtonIndex = Convert.ToInt32(aValue);
                                                break;
                                            case "toolbarImageID":
                                                aMenu.ToolbarImageID = Convert.ToInt32(aValue);
                                                break;
                                            case "user":
                                                aMenu.User = aValue;
                                                break;
                                        }
                                    }
                                }
                                if (aMenu != null)
                                {
                                    if (aMenuColl == null)
                                    {
                                        aMenuColl = new CPDMPMenuCollection();
                                    }
                                    aMenuColl.Add(aMenu);
                                }
                            }
                        }
                    }
                }

                return aMenuColl;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Parses the same files the same way as GetMenu, but reads the entries from
        /// XPlmPDMWEAddin/Task/&lt;language&gt;. It fills the same CPDMPMenu type and merges
        /// ProgIds into the same kind of distinct list. Returns null when aMenuFiles is null or
        /// nothing is found.
        /// </summary>
        public CPDMPMenuCollection GetTask(object aUtil, string aRootDir, string aLanguage, ref List<string> aProgIds, IFieldCollection aMenuFiles)
        {
            try
            {
                CPDMPMenuCollection aMenuColl = null;
                object aXmlDocument = null;

                if (aMenuFiles != null)
                {
                    foreach (IField aField in aMenuFiles)
                    {
                        string sFile = aField.Name;
                        string opath = aRootDir + "\\xml\\" + sFile;
                        aXmlDocument = (aUtil as XPlmComConnector.IXPlmUtilities).DOMParse(opath);
                        if (aXmlDocument == null)
                        {
                            continue;
                        }

                        // Only this path differs from GetMenu; with aLanguage "de" it becomes
                        // XPlmPDMWEAddin/Task/de.
                        string xpath = "XPlmPDMWEAddin/Task/";
                        string xpathScriptEngine = "XPlmPDMWEAddin/ScriptEngine";
                        string sProgId = null;
                        System.Xml.XmlDocument xmlDocument = (System.Xml.XmlDocument)aXmlDocument;
                        xpath += aLanguage;
                        System.Xml.XmlNode node = xmlDocument.SelectSingleNode(xpathScriptEngine);
                        if (node != null)
                        {
                            sProgId = node.InnerText;
                            if (aProgIds == null)
                            {
                                aProgIds = new List<string>();
                            }
                            if (!aProgIds.Contains(sProgId))
                            {
                                aProgIds.Add(sProgId);
                            }
                        }

                        System.Xml.XmlNode taskNode = xmlDocument.SelectSingleNode(xpath);
                        if (taskNode != null)
                        {
                            foreach (System.Xml.XmlNode xnode in taskNode.SelectNodes("*"))
                            {
                                CPDMPMenu aMenu = new CPDMPMenu();
                                aMenu.ScriptEngine = sProgId;
                                System.Xml.XmlAttributeCollection aAttributeCollection = xnode.Attributes;
                                string aMenuType = xnode.Name;
                                if (aAttributeCollection != null)
                                {
                                    foreach (System.Xml.XmlAttribute aMenuAttribute in aAttributeCollection)
                                    {
                                        string aName = aMenuAttribute.Name;
                                        string aValue = aMenuAttribute.Value; ;
                                        aMenu.MenuType = aMenuType;
                                        // Attributes map exactly as in GetMenu, and a non-integer
                                        // value in one of the four numeric attributes throws
                                        // FormatException.
                                        switch (aName)
                                        {
                                            case "cmdID":
                                                aMenu.CmdID = Convert.ToInt32(aValue);
                                                break;
                                            case "callback":
                                                aMenu.Callback = aValue;
                                                break;
                                            case "menuString":
                                                aMenu.MenuString = aValue;
                                                break;
                                            case "edmMenuFlags":
                                                aMenu.PDMPMenuFlags = Convert.ToInt32(aValue);
                                                break;
                                            case "statusBarHelp":
                                                aMenu.StatusBarHelp = aValue;
                                                break;
                                            case "toolbarToolTip":
                                                aMenu.ToolbarToolTip = aValue;
                                                break;
                                            case "toolbarButtonIndex":
                                                aMenu.ToolbarButtonIndex = Convert.ToInt32(aValue);
                                                break;
                                            case "toolbarImageID":
                                                aMenu.ToolbarImageID = Convert.ToInt32(aValue);
                                                break;
                                            case "user":
                                                aMenu.User = aValue;
                                                break;
                                        }
                                    }
                                }
                                if (aMenu != null)
                                {
                                    if (aMenuColl == null)
                                    {
                                        aMenuColl = new CPDMPMenuCollection();
                                    }
                                    aMenuColl.Add(aMenu);
                                }
                            }
                        }
                    }
                }

                return aMenuColl;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Flattens a vault command into a table named EdmCmdDataCollection, with one field row per
        /// element of pData in array order. Each row repeats the command type and ID, plus the
        /// comment when it is not null, and copies every raw EdmCmdData member. For the command
        /// types in the switch it also adds FileID, FolderID and ModelFullName. Returns null when
        /// pData is empty; a null pData throws on Length.
        /// </summary>
        public ITable GetEdmCmdDataCollection(EdmCmd poCmd, System.Array pData)
        {
            try
            {
                ITable res = null;

                for (int ix = 0; ix < pData.Length; ix++)
                {
                    // Each element must be an EdmCmdData; any other element type throws
                    // InvalidCastException.
                    EdmCmdData aData = (EdmCmdData)pData.GetValue(ix);
                    IFieldCollection aFieldColl = new CFieldCollectionClass();

                    aFieldColl.AddField("meCmdType", poCmd.meCmdType);
                    aFieldColl.AddField("mlCmdID", poCmd.mlCmdID);
                    // A null comment adds no field at all, so rows for such commands lack
                    // mbsComment entirely.
                    if (poCmd.mbsComment != null)
                    {
                        aFieldColl.AddField("mbsComment", poCmd.mbsComment);
                    }
                    aFieldColl.AddField("mlObjectID1", aData.mlObjectID1);
                    aFieldColl.AddField("mlObjectID2", aData.mlObjectID2);
                    aFieldColl.AddField("mlObjectID3", aData.mlObjectID3);
                    aFieldColl.AddField("mlObjectID4", aData.mlObjectID4);
                    aFieldColl.AddField("mbsStrData1", aData.mbsStrData1);
                    aFieldColl.AddField("mbsStrData2", aData.mbsStrData2);
                    aFieldColl.AddField("mbsStrData3", aData.mbsStrData3);
                    aFieldColl.AddField("mlLongData1", aData.mlLongData1);
                    aFieldColl.AddField("mlLongData2", aData.mlLongData2);
                    aFieldColl.AddField("mlLongData3", aData.mlLongData3);

                    // Which data member carries the folder and the path depends on the command
                    // type. For every listed type FileID is mlObjectID1 as text. Unlisted types
                    // get none of the three derived fields, only the raw ones above.
                    switch (poCmd.meCmdType)
                    {
                        // Menu commands carry the folder in mlObjectID3. The file and folder
                        // objects are fetched from the vault and the path comes from GetLocalPath,
                        // so each row costs two vault lookups.
                        case EdmCmdType.EdmCmd_Menu:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID3));

                            var aDoc = (IEdmFile5)poCmd.mpoVault.GetObject(EdmObjectType.EdmObject_File, aData.mlObjectID1);
                            var aFolder = (IEdmFolder5)poCmd.mpoVault.GetObject(EdmObjectType.EdmObject_Folder, aData.mlObjectID3);
                            aFieldColl.AddField("ModelFullName", aDoc.GetLocalPath(aFolder.ID));
                            break;

                        // Check-in notifications take the path from mbsStrData2, while the other
                        // post events below use mbsStrData1.
                        case EdmCmdType.EdmCmd_PostNotifyCheckIn2:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData2);
                            break;

                        case EdmCmdType.EdmCmd_PostAdd:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData1);
                            break;

                        case EdmCmdType.EdmCmd_PostLock:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData1);
                            break;

                        case EdmCmdType.EdmCmd_PostUnlock:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData1);
                            break;

                        case EdmCmdType.EdmCmd_PostState:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData1);
                            break;

                        // Task runs resolve the path through the vault from file ID mlObjectID1
                        // and folder ID mlObjectID2, instead of reading a string member.
                        case EdmCmdType.EdmCmd_TaskRun:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", ((IEdmFile5)poCmd.mpoVault.GetObject(EdmObjectType.EdmObject_File, aData.mlObjectID1)).GetLocalPath(aData.mlObjectID2));
                            break;

                        case EdmCmdType.EdmCmd_SearchResultsDoubleClicked:
                            aFieldColl.AddField("FileID", System.Convert.ToString(aData.mlObjectID1));
                            aFieldColl.AddField("FolderID", System.Convert.ToString(aData.mlObjectID2));
                            aFieldColl.AddField("ModelFullName", aData.mbsStrData1);
                            break;

                        default:
                            break;
                    }

                    // The table is created on the first row, which is why an empty pData yields
                    // null rather than an empty table.
                    if (res == null)
                    {
                        res = new CTableClass();
                        res.Name = "EdmCmdDataCollection";
                    }
                    res.FieldCollectionTable.Add(aFieldColl);
                }

                return res;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Converts command data into EdmSelItem2 form. mlObjectID1 becomes the item ID,
        /// mlObjectID2 the parent, mlLongData1 is cast to EdmObjectType and mlLongData2 becomes the
        /// version. Returns null for null or empty input; otherwise the array has the same length
        /// and order as ppoData.
        /// </summary>
        public Array getTaskItems(Array ppoData)
        {
            try
            {
                EdmSelItem2[] paItems = null; ;
                List<EdmSelItem2> aSelItems = null;
                if (ppoData != null)
                {
                    for (int ix = 0; ix < ppoData.Length; ix++)
                    {
                        EdmCmdData aData = (EdmCmdData)ppoData.GetValue(ix);
                        EdmSelItem2 aSelItem = new EdmSelItem2
                        {
                            mlID = aData.mlObjectID1,
                            mlParentID = aData.mlObjectID2,
                            meType = (EdmObjectType)aData.mlLongData1,
                            mlVersion = aData.mlLongData2
                        };
                        if (aSelItems == null)
                        {
                            aSelItems = new List<EdmSelItem2>();
                        }
                        aSelItems.Add(aSelItem);
                    }
                    // aSelItems stays null when ppoData has no elements, which leaves paItems
                    // null.
                    if (aSelItems != null)
                    {
                        paItems = new EdmSelItem2[aSelItems.Count];
                        aSelItems.CopyTo(paItems);
                    }
                }
                return paItems;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Decides how a command should run with respect to starting CAD. Run comes back when
        /// StartCAD is missing or not "true" in any case, or when StartCADExtensions is missing.
        /// Otherwise the result is NotApplicable unless an extension of a processed file matches,
        /// which gives StartCadAndRun. poCmd and ppoData are passed by ref, but neither this method
        /// nor its helpers reassign them.
        /// </summary>
        public ExecutionState IsCadStartNecessary(object aUtil, CPDMPLogging logging, ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase aMethodInfo = null;
            ExecutionState result = ExecutionState.Run;
        
            try
            {
                aMethodInfo = MethodBase.GetCurrentMethod();
                // logStart is paired with logEnd in the finally block, so the nested log block is
                // closed even when a property read or the extension lookup throws.
                logging.logStart(aMethodInfo, 4);
                IXPlmUtilities Util = aUtil as IXPlmUtilities;
                string propertyValue = Util.GetProperty("StartCAD");
                // Only null counts as undefined. An empty string passes this test and is then
                // treated as not true.
                if (propertyValue != null)
                {
                    logging.log(5, "StartCadProperty is set.");
                    // Upper-casing lets "true", "True" and "TRUE" all count; anything else,
                    // including "1", keeps Run.
                    if (propertyValue.ToUpper() == "TRUE")
                    {
                        logging.log(5, "StartCadProperty is set to true.");
                        string propertyValueStartCad = Util.GetProperty("StartCADExtensions");
                        if (propertyValueStartCad != null)
                        {
                            result = ExecutionState.NotApplicable; /*This means if for a extension no cad start is necessary this function returns ExecutionState.NotApplicable*/
                            logging.log(5, "StartCADExtensions are set: " + propertyValueStartCad);

                            // This builds the full command row table just to read extensions. For
                            // menu commands that means vault lookups, and an empty ppoData gives
                            // an empty list, so the result stays NotApplicable.
                            List<String> AllExtensionsProcessedByAddin = getAllExtensionsProcessedByAddin(ref poCmd, ref ppoData);

                            foreach (var extension in AllExtensionsProcessedByAddin)
                            {
                                // Matching is a case-insensitive substring test against the whole
                                // property text, not against a split list. With StartCADExtensions
                                // "SLDPRT;SLDASM" and a processed file part.sldprt, "sldprt" is
                                // found and the loop stops at that first hit. Any extension that
                                // occurs anywhere inside the text counts.
                                if (propertyValueStartCad.ToLower().Contains(extension.ToLower()))
                                {
                                    logging.log(5, "Starting CAD System is necessary.");
                                    result = ExecutionState.StartCadAndRun;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            logging.log(5, "Error: If StartCAD is set to true, the property StartCadProperty needs to be defined, but it is not available.");
                        }
                    }
                    else
                    {
                        logging.log(5, "Propertry 'StartCAD' is NOT set to true.");
                    }
                }
                else
                {
                    logging.log(10, "Property 'StartCAD' is not defined.");
                }

            }
            finally
            {
                logging.logEnd(4);
            }
            // Reached only when nothing threw; an exception propagates after logEnd, and this line
            // is not written.
            logging.log(10, "Result of IsCadStartNecessary = "+result.ToString());
            return result;
        }

        /// <summary>
        /// Runs the startCAD macro from the script file named by the Scriptengine property. Returns
        /// true once RunMacro2 returns, and false when the property is null. Exceptions from the
        /// macro call propagate after logEnd.
        /// </summary>
        public Boolean startCadForAddinFunctionExecution(object aUtil, CPDMPLogging logging, ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase aMethodInfo = null;
            Boolean result = false;
            try
            {
                aMethodInfo = MethodBase.GetCurrentMethod();
                logging.logStart(aMethodInfo, 4);
                IXPlmUtilities Util = aUtil as IXPlmUtilities;
                string macroFile = Util.GetProperty("Scriptengine");

                if (macroFile != null)
                {
                    logging.log(5, "Start process for CAD System will be initiated.");
                    IXPlmDocument XPlmDoc = null;
                    IXPlmDocument ProcessedParam = null;

                    // Both document arguments go in as null references by ref; whatever RunMacro2
                    // writes into them is not read afterwards.
                    Util.RunMacro2(macroFile, "startCAD", ref XPlmDoc, ref ProcessedParam);

                    logging.log(5, "Start process for CAD System initiated.");
                    result = true;
                }
                else
                {
                    logging.log(10, "Property 'Scriptengine' is not defined.");
                }
            }
            finally
            {
                logging.logEnd(4);
            }
            return result;
        }

        /// <summary>
        /// Collects the distinct, non-empty file extensions of all command rows, in first-seen
        /// order. Duplicates are removed by exact comparison, so "SLDPRT" and "sldprt" are both
        /// kept; IsCadStartNecessary lowercases them before matching anyway.
        /// </summary>
        private List<string> getAllExtensionsProcessedByAddin(ref EdmCmd poCmd, ref EdmCmdData[] ppoData){

            List<String> AllExtensionsProcessedByAddin = new List<string>();

            // A null table, from an empty ppoData, leaves the returned list empty.
            ITable cmdData = GetEdmCmdDataCollection(poCmd, ppoData);
            if (cmdData != null)
            {

                foreach (IFieldCollection cmdDataRow in cmdData.FieldCollectionTable)
                {
                    String ExtensionOfProcessedFile = getExtensionOfProcessedFileData(cmdDataRow, ref poCmd);
                    if (!String.IsNullOrEmpty(ExtensionOfProcessedFile))
                    {
                        if (!AllExtensionsProcessedByAddin.Contains(ExtensionOfProcessedFile))
                        {
                            AllExtensionsProcessedByAddin.Add(ExtensionOfProcessedFile);
                        }
                    }
                }
            }

            return AllExtensionsProcessedByAddin;
        }

        /// <summary>
        /// Picks the raw string member of a row that holds the processed file's path for this
        /// command type, and returns that path's extension, or an empty string when the type
        /// carries no path.
        /// </summary>
        private string getExtensionOfProcessedFileData(IFieldCollection pFieldCollection, ref EdmCmd poCmd)
        {
            /*Determine field name of ModelFullName-Field (depending command type)*/
            int pathFieldNo = 1;

            // Card buttons and all check-in notification variants read mbsStrData2. The listed
            // pre-operation, Esl and EndCheckOutIterative commands are set to 0 and give no
            // extension. Every other type keeps 1 and reads mbsStrData1, including Menu and
            // TaskRun.
            switch (poCmd.meCmdType)
            {
                case EdmCmdType.EdmCmd_CardButton:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PostNotifyCheckIn2:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PostNotifyCheckIn3:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PostNotifyCheckIn4:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PostNotifyCheckIn5:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PostNotifyCheckIn:
                    pathFieldNo = 2;
                    break;
                case EdmCmdType.EdmCmd_PreReadWrite:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreGetWhereUsed:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreUndoCheckOut:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreUndoCheckOutIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreGetDeleted:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreGetFromArchive:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreUpdatePcon:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreUpdatePconIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMoveFilesTo:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMoveFilesToIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreWhoUsedIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreViewTransform:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMakePdf:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMakePdfIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreCreateMakoFile:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreFilenameChanged:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreFilenameChangedIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMoveFilesBack:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_PreMoveFilesBackIterative:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_Esl_FileSaveAs:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_Esl_EndCreateNewFile:
                    pathFieldNo = 0;
                    break;
                case EdmCmdType.EdmCmd_EndCheckOutIterative:
                    pathFieldNo = 0;
                    break;
                default:
                    break;
            }

            string extension = String.Empty;
            /*Access ModelFullPath-Field of field collection to evaluate the extension of the processed file*/
            if (pathFieldNo == 1)
            {
                // This reads the raw mbsStrData1 copy stored in the row, not the ModelFullName
                // field.
                string filePath = pFieldCollection.getItemByName2("mbsStrData1");
                extension = getExtensionOfProcessedFile(filePath);
            }
            else if (pathFieldNo == 2)
            {
                string filePath = pFieldCollection.getItemByName2("mbsStrData2");
                extension = getExtensionOfProcessedFile(filePath);
            }

            return extension;
        }

        /// <summary>
        /// Returns the extension of the last path segment without its dot. It returns empty for
        /// blank input, for a path that GetFileName rejects, and for a name without any dot. A
        /// trailing all-digit part is skipped when at least three parts exist: "part.SLDDRW.7"
        /// splits into part, SLDDRW, 7 and gives SLDDRW, while "part.SLDPRT" gives SLDPRT.
        /// </summary>
        private string getExtensionOfProcessedFile(string processedFile)
        {
            /*Let .NET evaluate if there is a file extension*/
            if (!String.IsNullOrWhiteSpace(processedFile))
            {
                String fileName = null;
                try
                {
                    // Exceptions from GetFileName, such as those for invalid path characters under
                    // .NET Framework, are swallowed, so the extension simply comes out empty.
                    fileName = System.IO.Path.GetFileName(processedFile);
                }
                catch
                {
                }
                if (!String.IsNullOrWhiteSpace(fileName))
                {
                    /*detect if fileName carries a numeric suffix after the extension, e.g. part.SLDDRW.7*/
                    string[] nameParts = fileName.Split(".".ToCharArray());

                    // All is true on an empty string, so a trailing dot counts as a numeric suffix
                    // and "a.b." gives "b". Char.IsNumber also accepts non-ASCII digits. A name
                    // that starts with a dot, such as ".cfg", reaches the second branch and gives
                    // "cfg".
                    if (nameParts.Length >= 3 && nameParts[nameParts.Length - 1].All(Char.IsNumber))
                    {
                        /*file containing data with extension, a number*/
                        return nameParts[nameParts.Length - 2];
                    }
                    else if (nameParts.Length >= 2)
                    {
                        /*file containing data with extension in the field ModelFullPath*/
                        return nameParts[nameParts.Length - 1];
                    }
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns only the vault's major version number; the minor number is read and dropped.
        /// With a null vault no call is made and 0 is returned.
        /// </summary>
        public int getPDMVersion(IEdmVault5 pVault)
        {
            try
            {
                int major = 0;
                int minor = 0;

                if (pVault != null)
                {
                    pVault.GetVersion(ref major, ref minor);
                }

                return major;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
