/*
 * Holds the shared runtime state of a dialog host: options read from configuration, a capped
 * in-memory message list mirrored to a log, a table of structure, table and field names, and lists
 * of PLM connectors and CAD adapters. The constructor reads the XML configuration through the
 * utilities object, fills the name table with defaults and starts messaging. SetProperties then
 * overrides names and options from a parameter list, so option-dependent members only reflect
 * configuration after it has run. HandleEvent looks up an event's Methods table in the event
 * transaction file and runs each configured macro through RunScriptEngineCallback. That method
 * prepares a RETURN structure for the macro to fill and maps its result type to continue, abort,
 * warn or throw.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.BelteDor.UserControls.FenraTraSplashScreen;
using Microsoft.Win32;
using XPlmComConnector;
using XPlmComDataTypes;
using EvtaVia;

namespace com.fenratra.BelteDor
{
    public class Core
    {
        /// <summary>
        /// Target file for SerializeDataModel, read from the SerializeDataModelFile option; it
        /// stays null when the option is absent, and then nothing is written.
        /// </summary>
        private string dataModelPath;
        /// <summary>
        /// Message limit from configuration; 0 until SetProperties runs, then the parsed
        /// MessageBuffer option, or 100 when that option is missing or not an integer.
        /// </summary>
        private int configMessageBuffer;
        /// <summary>
        /// Limit set through the MessageBuffer property; 0 means "not set" and defers to the
        /// configured value.
        /// </summary>
        private int messageBuffer;
        /// <summary>
        /// Names used for structure, table and field lookups; the constructor fills them with
        /// defaults and SetFenraTraComDataTypesNames overwrites them by field name.
        /// </summary>
        public DataTypesNames CDTNames ;

        internal DialogLogWrapper Log { get; set; }
        public String            TimeLogFile { get; set; }
        public ObservableCollection<FenraTraMessage> FenraTraMessages { get; set; }

        public int MessageBuffer
        {
            // A non-zero explicit value wins over configuration: explicit 0 with config 100 gives
            // 100, and explicit 20 gives 20.
            get
            {
                if (this.messageBuffer != 0)
                    return this.messageBuffer;
                else
                    return this.configMessageBuffer;
            }
            set
            {
                this.messageBuffer = value;
            }
        }
        internal IntPtr InvocatorWNDHandle { get; set; } = IntPtr.Zero;
        public FenraTraSplashScreenController SplashScreen { get; private set; }
        public IXPlmUtilities FenraTraUtils { get; set; }
        /// <summary>
        /// Built by SetProperties from the transaction and source attributes of the configuration.
        /// </summary>
        internal string UserProfileFileName { get; private set; }
        internal bool UserProfileMode { get; set; }
        internal bool AsyncModeDialog { get; set; } = true;
        /// <summary>
        /// Handle passed to GetXmlParameterList1; while it is null, HandleEvent lets every event
        /// through.
        /// </summary>
        public object EventTransactionFileObject { get; set; }
        internal string PLMUser { get; set; }
        public bool IsPlmConnected { get; set; }
        /// <summary>
        /// GetPLMUser only queries this list when it holds exactly one connector.
        /// </summary>
        public List<IXPlmGenericPlmInterface> PLMConnector { get; set; }
        public List<IXPlmCommonCADAdapter> CommonCADAdapter { get; set; }

        /// <summary>
        /// The message collection must exist before WMessage runs here; Log is still null at this
        /// point, so this first message reaches only the collection.
        /// </summary>
        public Core()
        {
            this.TimeLogFile = "";
            this.IsPlmConnected = false;
            this.FenraTraUtils = new CXPlmUtilitiesClass();
            this.FenraTraUtils.ReadXmlConfigurationFiles();
            this.SetDefaultFenraTraComDataTypeNames();
            this.FenraTraMessages = new ObservableCollection<FenraTraMessage>();
            WMessage("FenraTraMessaging initialized", FenraTraMessageType.INFO);

            this.PLMConnector = new List<IXPlmGenericPlmInterface>();
            this.CommonCADAdapter = new List<IXPlmCommonCADAdapter>();
        }

        public void SetProperties(IParameterList config)
        {
            // A null config leaves every default in place, including a configured message limit of
            // 0 and a null Log.
            if (config == null)
                return;

            // Name overrides are applied first because every later lookup uses
            // CDTNames.StructureName_Options, so a renamed options structure already takes effect
            // within this same call.
            IFieldCollection dataTypeNames = config.getStructure("DataTypeNames")?.FieldCollection;
            if (dataTypeNames != null)
                SetFenraTraComDataTypesNames(dataTypeNames);

            // The log is created after the name overrides, so on a first call any error raised
            // while applying them meets a null Log and is not written anywhere.
            SetSTDLog(config);
            // A missing or unparsable value falls back to true.
            this.AsyncModeDialog = bool.TryParse(config.getFieldFromStructureCollection(nameof(AsyncModeDialog), this.CDTNames.StructureName_Options)?.StringValue, out bool bval) ? bval : true;

            IField timeLogFileIField = config.getFieldFromStructureCollection(nameof(TimeLogFile), CDTNames.StructureName_Options);
            if (timeLogFileIField != null)
                TimeLogFile = (string)timeLogFileIField.Value;

            // A controller is only created when the option parses to true; otherwise SplashScreen
            // keeps its current value, and the SplashScreen?.Show calls do nothing while it is
            // null.
            if (bool.TryParse(config.getFieldFromStructureCollection("EnableSplashScreen", CDTNames.StructureName_Options)?.StringValue, out bval) && bval)
                this.SplashScreen = new FenraTraSplashScreenController();

            IField userprofilemodeIField = config.StructureCollection.getFieldByName(nameof(UserProfileMode), CDTNames.StructureName_Options);
            // Unlike AsyncModeDialog, a missing or unparsable value falls back to false.
            this.UserProfileMode = bool.TryParse(userprofilemodeIField?.StringValue, out bval) ? bval : false;

            string transaction = config?.Attributes?.getItemByName2("transaction");
            string source = Path.GetFileName(config?.Attributes?.getItemByName2("source"));
            // Example: transaction "Save" and source "C:\cfg\events.xml" give
            // "FenraTraUserProfile_Save_events.xml"; a missing attribute adds an empty piece, as
            // in "FenraTraUserProfile__events.xml".
            this.UserProfileFileName = "FenraTraUserProfile_"+transaction+"_"+source;

            this.dataModelPath = config?.StructureCollection?.getFieldByName("SerializeDataModelFile", CDTNames.StructureName_Options)?.StringValue;

            IField messageBufferIField = config.StructureCollection.getFieldByName(nameof(this.MessageBuffer), CDTNames.StructureName_Options);
            // The default of 100 applies when the field is missing or not an integer.
            this.configMessageBuffer = int.TryParse(messageBufferIField?.StringValue, out int ival) ? ival : 100;
        }

        /// <summary>
        /// Replaces any previous log wrapper; the LogFile field is handed over as is, including
        /// null when the option is missing.
        /// </summary>
        public void SetSTDLog(IParameterList config)
        {
            IField LogFileIField = config.getFieldFromStructureCollection("LogFile", CDTNames.StructureName_Options);
            this.Log = new DialogLogWrapper(LogFileIField);
        }

        /// <summary>
        /// Each call reopens the file in append mode, so lines from separate calls accumulate,
        /// stamped in UTC with milliseconds and invariant culture; an empty or whitespace
        /// TimeLogFile turns this off, and I/O errors are logged, not thrown.
        /// </summary>
        public void WTimeDebug(string text)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(this.TimeLogFile))
                {
                    using (StreamWriter file = new StreamWriter(this.TimeLogFile, true))
                    {
                        file.WriteLine(System.DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + ": " + text);
                        file.Flush();
                        file.Close();
                    }
                }
            }
            catch (Exception e)
            {
                this.Log?.WriteError(e.ToString());
            }
        }

        public void WMessage(string text, FenraTraMessageType mtype)
        {
            // Only the oldest entry is dropped per call, so the list is capped at MessageBuffer +
            // 1: with a limit of 100, a call at 101 entries removes one and adds one. Lowering the
            // limit stops growth but does not shrink a longer list. Before SetProperties the limit
            // is 0, so only the newest message is kept.
            if (this.FenraTraMessages.Count > this.MessageBuffer)
            {
                this.FenraTraMessages.RemoveAt(0);
            }
            var m = new FenraTraMessage();
            m.Message = text;
            m.MessageType = mtype;
            // Collection entries use local time, while WTimeDebug writes UTC.
            m.Time = DateTime.Now;
            this.FenraTraMessages.Add(m);
            // ABORT and any other type without a case are only added to the collection, not
            // written to the log.
            switch (mtype)
            {
                case FenraTraMessageType.ERROR:
                    this.Log?.WriteError(text);
                    break;
                case FenraTraMessageType.WARNING:
                    this.Log?.WriteWarning(text);
                    break;
                case FenraTraMessageType.INFO:
                    this.Log?.WriteInfo(text);
                    break;
            }
        }

        /// <summary>
        /// Collects every instance field of DataTypesNames, public or not, into a new collection
        /// keyed by field name; the result has the shape SetFenraTraComDataTypesNames accepts.
        /// </summary>
        public IFieldCollection GetFenraTraComDataTypesNames()
        {
            IFieldCollection    Result = new CFieldCollectionClass();
            FieldInfo[]         fieldInfos = typeof(DataTypesNames).GetFields(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
            foreach (var f in fieldInfos)
            {
                Result.AddField(f.Name, f.GetValue(this.CDTNames));
            }
            return Result;
        }

        public void SetFenraTraComDataTypesNames(IFieldCollection pInput)
        {
            try
            {
                if (pInput == null)
                    return;
                // Writing through an object and casting back makes the reflection writes land in
                // CDTNames even if DataTypesNames is a value type, where SetValue on a copy would
                // be lost.
                object obj = this.CDTNames;
                FieldInfo[] fieldInfos = typeof(DataTypesNames).GetFields(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
                foreach (IField field in pInput)
                {
                    // Field names are unique within a type, so an entry naming an unknown field
                    // matches nothing and is skipped.
                    List<FieldInfo> result = fieldInfos.Where(x => x.Name == field.Name).ToList();
                    if (result.Count == 1)
                        result.First().SetValue(obj, field.Value);
                }
                this.CDTNames = (DataTypesNames)obj;
            }
            catch (Exception e)
            {
                this.Log?.WriteError(e.ToString());
            }
        }

        /// <summary>
        /// Runs from the constructor; any value here can later be replaced by a same-named entry in
        /// the DataTypeNames structure of the configuration.
        /// </summary>
        private void SetDefaultFenraTraComDataTypeNames()
        {     
              //<-- Table names
             this.CDTNames.TableName_ContextMenuItems_TreeListView          = "ContextMenuItems";
             this.CDTNames.TableName_ContextMenuItems_WorkspaceCTRL         = "ContextMenuItems_WSFOLDER";
             this.CDTNames.TableName_ContextMenuItems_WorkspaceDirectoriesCTRL = "ContextMenuItems_WSDIRECTORY";

            //<-- CONSTANTS
             this.CDTNames.StructureName_MetaData                   = "MetaData";
             this.CDTNames.StructureName_Options                    = "Options";
             this.CDTNames.StructureName_Collaboration              = "FenraTraCollaboration";
             this.CDTNames.StructureName_CheckInstructions          = "CheckInstructions";
             this.CDTNames.StructureName_FileExtensionImages        = "FileExtensionImages";
             this.CDTNames.StructureName_GlobalHideFilters          = "GlobalHideFilters";
             this.CDTNames.StructureName_RETURN                     = "RETURN";

             this.CDTNames.FieldName_CLB_ModelStamp                 = "ModelStamp";
             this.CDTNames.FieldName_CLB_TimeStamp                  = "cax_timestamp";
             this.CDTNames.FieldName_PLM_TimeStamp                  = "TimeStamp";
             this.CDTNames.FieldName_FILE_ModelStamp                = "ModelStamp";
             
             this.CDTNames.FieldName_IsCurrentCheckAttribute        = "is_current";
             this.CDTNames.FieldName_GetAccessCheckAttribute        = "can_update";
             this.CDTNames.FieldName_LockedBy                       = "locked_by_id";
             this.CDTNames.FieldName_UserName                       = "UserName";
             this.CDTNames.FieldName_UnlockOnSave                   = "UnlockOnSave";

             this.CDTNames.FieldName_ModelAccess                    = "ModelAccess";
             this.CDTNames.FieldName_ModelModified                  = "ModelModified";
             this.CDTNames.FieldName_ModelModifiedWorkspace         = "ModelModifiedWorkspace";
             this.CDTNames.FieldName_SetWorkspaceModifiedOnRefresh  = "SetWorkspaceModifiedOnRefresh";
             this.CDTNames.FieldName_PreviewBitmap                  = "ModelPreviewBitmapFileName";
             this.CDTNames.FieldName_ModelFullName                  = "ModelFullName";
             this.CDTNames.FieldName_ModelName                      = "ModelName";

             this.CDTNames.FieldName_DialogRowData                  = "FenraTraDialogRowData";
             this.CDTNames.FieldName_TwinCollection                 = "FenraTraTwinCollection";
             this.CDTNames.FieldName_ModifyFather                   = "ModifyFather";
             this.CDTNames.FieldName_ComponentName                  = "ComponentName";
             this.CDTNames.FieldName_ShowInWorkspace                = "ModelShowInWorkspace";
             this.CDTNames.FieldName_HasCollaborationOverrideFlag   = "HasCollaborationOverrideFlag";
             this.CDTNames.FieldName_ColumnsRowID                   = "RowID";
             this.CDTNames.FieldName_CallbackParameter              = "CallbackParameter";
             this.CDTNames.FieldName_FileExtension                  = "ModelFullName";
             this.CDTNames.FieldName_WorkSpaceItem                  = "IWorkSpaceItem";
             this.CDTNames.FieldName_ProgressBar                    = "IProgressBar";
             this.CDTNames.FieldName_CadIdentifier                  = "CadIdentifier";
             this.CDTNames.FieldName_PropertyGridWidth               = "Width";
             this.CDTNames.FieldName_PropertyGridPosition           = "Position";
             this.CDTNames.FieldName_NoEdit                         = "NoEdit";
             this.CDTNames.StructureName_NoEdit                     = "RowData";
        }

        public bool RunScriptEngineCallback(string scriptEngine, string methodName, IXPlmDocument pInput, IXPlmDocument pOutput, object tlv = null)
        {

            this.Log?.WriteDebug("");

            // A fresh parameter list replaces whatever pOutput held, so when an event runs several
            // macros only the last run's output remains.
            pOutput.ParameterList = new CParameterListClass();
            bool Result = true;

            // setup return value structure
            CStructureClass creturn = new CStructureClass { Name = this.CDTNames.StructureName_RETURN };
            IStructure returnstruc = creturn;
            pOutput.ParameterList.StructureCollection.Add(returnstruc);
            IField retType = new CFieldClass();
            retType.Name = "TYPE";
            retType.Value = "S";
            returnstruc.FieldCollection.Add(retType);
            IField retMessage = new CFieldClass();
            retMessage.Name = "MESSAGE";
            retMessage.Value = "";
            returnstruc.FieldCollection.Add(retMessage);
            IField retRefreshGUI = new CFieldClass();
            retRefreshGUI.Name = "GUIREFRESH";
            retRefreshGUI.Value = false;
            returnstruc.FieldCollection.Add(retRefreshGUI);

            // field structure for user inputs
            CStructureClass cu = new CStructureClass { Name = "FenraTraIgnoreUserInput" };
            IStructure cuidskip = cu;
            pOutput.ParameterList.StructureCollection.Add(cuidskip);

            // field structure for user changes
            CStructureClass cch = new CStructureClass { Name = "FenraTraCollaborationChanges" };
            IStructure          uichanges = cch;
            pOutput.ParameterList.StructureCollection.Add(uichanges);
            // An exception from the macro becomes an abort that carries the exception text, so it
            // does not escape from this call.
            try
            {
                this.FenraTraUtils.RunMacro2(scriptEngine, methodName, ref pInput, ref pOutput);
            }
            catch(Exception e)
            {
                retMessage.Value = e.ToString();
                retType.Value = "A";
            }

            // "E" throws with the macro's message, "A" returns false, and "W" and "I" return true
            // after recording a message; "S" or any other value returns true silently. Example: a
            // macro that sets TYPE "W" and MESSAGE "x" adds the WARNING "RunMacro 'Warning' x" and
            // returns true.
            switch (retType.StringValue)
            {
                case "E":
                    throw new Exception(retMessage.StringValue);
                case "A":
                    Result = false;
                    WMessage("RunMacro 'Abort' " + retMessage.StringValue, FenraTraMessageType.ABORT);
                    break;
                case "W":
                    Result = true;
                    WMessage("RunMacro 'Warning' " + retMessage.StringValue, FenraTraMessageType.WARNING);
                    break;
                case "I":
                    Result = true;
                    WMessage("RunMacro 'Information' " + retMessage.StringValue, FenraTraMessageType.INFO);
                    break;
            }

            // tlv is bound at run time, so any object with a ReloadFenraTraCollaborationData
            // method fits; a null tlv skips the call, and an object without that method throws
            // here.
            dynamic tlv2 = tlv;
            tlv2?.ReloadFenraTraCollaborationData(uichanges);

            // Case is ignored, so a macro that sets GUIREFRESH to true or "TRUE" triggers Refresh
            // with pOutput.
            if (retRefreshGUI.StringValue.ToLower() == "true")
            {
                dynamic tlv3 = tlv;
                tlv3?.Refresh(null, null, pOutput);
            }
            return Result;
        }

        /// <summary>
        /// Returns true to let the caller go on and false to stop it; a missing transaction file,
        /// an unknown event or a missing Methods table all count as going on.
        /// </summary>
        public bool HandleEvent(string eventName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput, object tlv = null)
        {
            try
            {
                if (EventTransactionFileObject == null)
                {
                    this.Log?.WriteInfo("Missing EventTransactionFile -> Event: " + eventName + " ignored");
                    return true;
                }
                IParameterList param = null;
                // A lookup failure is swallowed and treated like an unknown event.
                try
                {
                    param = FenraTraUtils.GetXmlParameterList1(EventTransactionFileObject, eventName, null);
                }
                catch(Exception)
                {
                }

                if (param != null)
                {
                    ITable methodsTable = param.TableCollection.getItemByName("Methods");
                    if (methodsTable != null)
                    {
                        IFieldCollectionTable fct = methodsTable.FieldCollectionTable;
                        int max = fct.Count;
                        bool doprocess = true;
                        // The table is indexed from 1 to Count inclusive.
                        for (int i = 1; i <= max; i++)
                        {
                            IFieldCollection fc = fct[i];
                            var scriptEngine = fc.getItemByName2("scriptEngine");
                            var methodName = fc.getItemByName2("methodName");
                            var macroRunType = fc.getItemByName2("automate");
                            var question = fc.getItemByName2("question");

                            // automate "0" or any unlisted value skips the row, "1" runs the
                            // macro, and "2" runs it only after the user answers Yes.
                            switch (macroRunType)
                            {
                                case "0":
                                    break;
                                case "1":
                                    doprocess = RunScriptEngineCallback(scriptEngine, methodName, pInput, pOutput, tlv);
                                    break;
                                case "2":
                                    if (MessageBox.Show(question, "Question", System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                        doprocess = RunScriptEngineCallback(scriptEngine, methodName, pInput, pOutput, tlv);
                                    break;
                            }

                            // doprocess keeps its last value across rows, so a declined question
                            // or a skipped row leaves the earlier result. Example: rows "1" (macro
                            // succeeds), "2" (user says No) and "1" (macro aborts) run two macros
                            // and return false at the third row; rows after an abort never run.
                            if (doprocess == false)
                                return false;
                        }
                        return true;
                    }
                    else
                        this.Log?.WriteInfo("Table 'Methods' not found.");
                }
                else
                    this.Log?.WriteInfo("EventTransaction: " + eventName + " not found.");

                return true;
            }
            catch(Exception e)
            {
                string mstr = "ScriptEngineError " + e.ToString();
                WMessage("HandleEvent " + eventName + ": " + mstr, FenraTraMessageType.ERROR);
                return false;
            }
        }

        public void SerializeDataModel(IXPlmDocument pInput)
        {
            try
            {
                // The splash screen shows only while serializing and is hidden in the finally
                // block even after a failure; both calls do nothing when no controller was
                // created.
                this.SplashScreen?.Show(true, false, false);
                INetDocument netd = new NetDocument();
                netd.Set(pInput);
                // Without a configured SerializeDataModelFile nothing is written, but the INFO
                // message is still added.
                if (dataModelPath != null)
                    netd.Serialize(dataModelPath);

                WMessage("DataExport was serialized to " + dataModelPath, FenraTraMessageType.INFO);
            }
            catch (Exception e)
            {
                this.Log?.WriteError(e.ToString());
            }
            finally
            {
                this.SplashScreen?.Show(false, false, false);
            }
        }

        public void GetPLMUser()
        {
            this.Log?.WriteInfo("");
            try
            {
                IXPlmDocument pOutput = null;
                // With zero connectors or several, no user is fetched and PLMUser keeps its
                // previous value.
                if (this.PLMConnector.Count == 1)
                    pOutput = PLMConnector.First().GetUser();

                if (pOutput != null)
                {
                    // If the returned document has no parameter list, PLMUser becomes null.
                    this.PLMUser = pOutput.ParameterList?.FieldCollection.getItemByName2("USERID");
                    this.Log?.WriteInfo("GetPLMUser = "+this.PLMUser);
                }
            }
            catch (Exception e)
            {
                this.Log?.WriteError(e.ToString());
            }
        }

        /// <summary>
        /// Returns the chosen path, or an empty string when the dialog is cancelled or closed.
        /// </summary>
        public string AttachFileDialog(string fileName, string filterName, string fileExtension)
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            // Turning off the existence check lets the user type the name of a file that does not
            // exist yet.
            saveFileDialog.CheckFileExists = false;
            // Dots are stripped from fileExtension before use, so "pdf" and ".pdf" both give
            // DefaultExt ".pdf"; with filterName "PDF" the filter becomes "PDF (.pdf)|*.pdf".
            saveFileDialog.DefaultExt = "." + fileExtension.Replace(".","");   // default file extension 
            saveFileDialog.FileName = fileName+"."+saveFileDialog.DefaultExt;
            saveFileDialog.Filter = filterName+" (."+fileExtension.Replace(".", "") +")|*."+ fileExtension.Replace(".", ""); // Filter files by extension
            saveFileDialog.Title = "Select or Enter File";

            // Show save file dialog box
            Nullable<bool> result = saveFileDialog.ShowDialog();

            if (result == true)
            {
                return saveFileDialog.FileName;
            }
            return string.Empty;
        }
    }
}
