/*
 * Hosts a COM add-in inside Solid Edge that turns XML-described ribbon commands and application
 * events into macro calls on external script engines. The constructor loads configuration, the GUI
 * model, optional logging and user-control data into static state. OnConnection then stores the
 * application and add-in objects, creates the ribbon, document and dispatcher objects, and
 * subscribes this object to application, file-UI and shortcut-menu events. Button clicks and event
 * handlers build IParameterList inputs and send them through RunMacroAddin, which merges shared
 * property-grid and edge-bar data before calling FenraTraUtils.RunMacro. OnDisconnection fires an
 * exit event, destroys the engines, unsubscribes and clears the static state. Static methods write
 * the class's registry keys, and an assembly resolver loads dependencies from a folder named by an
 * environment variable.
 */
using FenraTraOLEMessageFilterLib;
using Microsoft.Win32;
using SolidEdgeFramework;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Windows.Forms;
using BrileTia.FenraTraAddinGUI;
using XPlmComConnector;
using XPlmComDataTypes;
using WelriVik;
using FenraTraSolidEdge.AddIn;
using FenraTraSolidEdgeUtilities;

namespace CyleRel
{
    [ComVisible(true)]
    [Guid("0561DB09-3336-47CD-B97D-B9ED4AC6F121")]
    [ProgId("CyleRel.FenraTraAddIn")]
    public partial class FenraTraAddIn : MarshalByRefObject, ISolidEdgeAddIn, ISEApplicationEvents, ISEFileUIEvents, ISEShortCutMenuEvents
    {
        /// <summary>
        /// Set in OnConnection and returned by the Application property, which is also the event
        /// source passed to AdviseSink; it stays null until Solid Edge connects the add-in.
        /// </summary>
        private SolidEdgeFramework.Application _application;
        /// <summary>
        /// Solid Edge's add-in object for this instance; AddInEx, AddInEx2, EdgeBarEx and
        /// EdgeBarEx2 are all `as` casts of it, so they are null before OnConnection or when the
        /// object lacks that interface.
        /// </summary>
        private SolidEdgeFramework.AddIn _addInInstance;
        private FenraTraSolidEdge.AddIn.RibbonController _ribbonController;
        /// <summary>
        /// Tracks the Solid Edge documents this add-in knows about: documents are added on
        /// activation and on new-document open and removed before close, and lookups here supply
        /// parents and edge bar pages.
        /// </summary>
        private FenraTraSolidEdgeDocumentController _fenraTraSolidEdgeDocumentController;
        /// <summary>
        /// Handed to Solid Edge as AddInInstance.Object in OnConnection and holds a back-reference
        /// to this add-in.
        /// </summary>
        private CyleRelDispatcher _dispatcher;
        /// <summary>
        /// Holds the event subscriptions made in OnConnection so that OnDisconnection can undo all
        /// of them with one call.
        /// </summary>
        private ConnectionPointController _connectionPointController;
        /// <summary>
        /// Distinct script engine prog IDs taken from the GUI descriptions; every event handler
        /// sends its event to each of them in list order, and OnDisconnection destroys each engine
        /// and then sets the list to null.
        /// </summary>
        internal static List<string> ScriptEngineProgIDs
        {
            get; set;
        }
        /// <summary>
        /// Parsed add-in XML model whose FenraTraGUIDescriptions (key/value pairs) drive the button
        /// lookup, the context menus and the GUI version; being static, it is shared by every
        /// instance and cleared in OnDisconnection.
        /// </summary>
        internal static FenraTraGlobalCommands FenraTraGUIModel
        {
            get; set;
        }
        /// <summary>
        /// Connector created in the constructor; it supplies configuration values through
        /// GetProperty, runs macros through RunMacro and destroys engines on disconnection.
        /// </summary>
        internal static IXPlmUtilities FenraTraUtils
        {
            get; set;
        }
        /// <summary>
        /// Re-entrancy guard for OnFenraTraCommandClick: set while a command chain runs and cleared
        /// in its finally block.
        /// </summary>
        internal static bool IsCallBackRunning
        {
            get; set;
        }
        /// <summary>
        /// Every use goes through `?.`, so while this is null all logging is skipped without error;
        /// because it is dynamic, the member calls are bound at run time.
        /// </summary>
        internal static dynamic Log
        {
            get; set;
        }
        /// <summary>
        /// True only when the constructor created the log itself; the finalizer checks it so that a
        /// log created elsewhere is not closed.
        /// </summary>
        internal bool LogCreatedByMyself
        {
            get; set;
        }
        /// <summary>
        /// Assigned only when EnableSolidEdgeAddinLogging parses as a boolean; otherwise it keeps
        /// its default of false.
        /// </summary>
        internal bool EnableLogging
        {
            get; set;
        }
        /// <summary>
        /// Settings handed to Log.Create: file path, log type, level and a non-singleton flag.
        /// </summary>
        internal IFieldCollection ComLogParameter
        {
            get; set;
        }
        /// <summary>
        /// Loaded at the end of the constructor; RunMacroAddin takes the PropertyGrids table and
        /// the EdgeBarPageIdentifier structure from it for every macro call.
        /// </summary>
        public static IParameterList UserControlParameter
        {
            get; set;
        }
        /// <summary>
        /// Created in the constructor and kept for the lifetime of the instance.
        /// </summary>
        private OLEMessageFilter OLEMessageFilter
        {
            get; set;
        }
        /// <summary>
        /// Registers the resolver before any instance constructor runs, so the assemblies the
        /// constructor needs can already be found in the bin folder.
        /// </summary>
        static FenraTraAddIn()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }
        /// <summary>
        /// FenraTra SolidEdge Addin constructor
        /// </summary>
        public FenraTraAddIn()
        {
            // Any failure here ends up in the catch, which logs only if a log exists; Solid Edge
            // still gets an instance with whatever was set before the failure.
            try
            {
                // Init global Utils member
                FenraTraUtils = new CXPlmUtilitiesClass();
                // Force loading of global configuartion files
                FenraTraUtils.ReadXmlConfigurationFiles();
                // Set callback ctl variable
                IsCallBackRunning = false;
                // Enable message filtering
                OLEMessageFilter = new OLEMessageFilterClass();
                // Init GUI Model
                FenraTraGUIModel = new FenraTraGlobalCommands();
                // Read XML files describing GUI, Commands and Events
                FenraTraGUIModel = MGUIUtilities.ReadFenraTraAddin("SolidEdgeMenuFiles");
                // Decscriptions file could not be processed
                if (FenraTraGUIModel == null)
                {
                    // Shown before the early return, which leaves logging, ScriptEngineProgIDs and
                    // UserControlParameter unset for this instance.
                    MessageBox.Show("CyleRel - BrileTia.FenraTraAddinGUI.MGUIUtilities :: ReadFenraTraAddin() encounters an uncomplete Addin.xml");
                    return;
                }
                // Show error messages for invalid XML entries
                if (FenraTraGUIModel.LogMessages.Count > 0)
                {
                    // Log is static and is only created further down, so these entries reach a log
                    // only if one already exists; the message box appears either way.
                    foreach (var entry in FenraTraGUIModel.LogMessages)
                        Log?.WriteError(entry);
                    MessageBox.Show("Addin.XML is faulty. Please take a look at the logging file for a detailed fault description.");
                }
                var enablelog = false;
                int loglevel = 300; // Default
                // Boolean.TryParse accepts "true" or "false" in any letter case; for a missing or
                // other value, enablelog stays false and logging stays off.
                if (Boolean.TryParse(FenraTraUtils.GetProperty("EnableSolidEdgeAddinLogging"), out enablelog))
                    EnableLogging = enablelog;
                int.TryParse(FenraTraUtils.GetProperty("SolidEdgeAddinLogLevel"), out loglevel);
                // A log is created only when the flag is true and a non-blank file path is
                // configured; in every other case Log stays as it was.
                if (enablelog)
                {
                    string logfile = FenraTraUtils.GetProperty("SolidEdgeAddinLogFile");
                    if (!String.IsNullOrWhiteSpace(logfile))
                    {
                        // The log is set up as a shared XML append log that is not a singleton,
                        // and LogCreatedByMyself is set so the finalizer closes it later.
                        Log = new LogWrapper { Tag = "SEADDIN" };
                        ComLogParameter = new CFieldCollectionClass();
                        ComLogParameter.AddField("File", logfile);
                        ComLogParameter.AddField("Type", "SharedXMLAppendLog");
                        ComLogParameter.AddField("LogLevel", loglevel);
                        ComLogParameter.AddField("UseSingletonLog", "False");
                        Log.Create(ComLogParameter);
                        Log?.WriteInfo("Initialized");
                        LogCreatedByMyself = true;
                    }
                }
                // Query all ScriptEngineProgIDs and put them into a list
                ScriptEngineProgIDs = new List<string>();
                // Collects each engine once, in first-seen order: descriptions with engines "A",
                // "B", "A" give the list [A, B].
                foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
                {
                    if (!ScriptEngineProgIDs.Contains(addinGUI.Value.ScriptEngine))
                        ScriptEngineProgIDs.Add(addinGUI.Value.ScriptEngine);
                }
                // Load user control information
                UserControlParameter = GetUserControlParameter();
            }
            catch (Exception ex)
            {
                Log?.WriteError(ex.ToString());
            }
        }
        /// <summary>
        /// FenraTra SolidEdge Addin destructor
        /// </summary>
        ~FenraTraAddIn()
        {
            // Runs on the finalizer thread at a time the garbage collector chooses, and closes the
            // log only if this instance created it.
            if (LogCreatedByMyself)
                Log?.Close();
        }
        /// <summary>
        /// This method is called when a button is clicked on any SolidEdge ribbon that has the appropriate FenraTra code written for it.
        /// </summary>
        /// <param name="CommandID">The ID for this Command</param>
        public void OnFenraTraCommandClick(int CommandID)
        {
            // A click that arrives while an earlier command chain is still running is dropped, not
            // queued.
            if (IsCallBackRunning == true)
                return;
            IsCallBackRunning = true;
            try
            {
                // Look for callback methods
                foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
                {
                    // A description takes part only if exactly one of its buttons has this ID;
                    // with none or with two or more it is skipped. Several descriptions can match,
                    // and each then runs its own chain in turn.
                    if (addinGUI.Value.CommandDefinition.Buttondefinition.ButtonCollection.Where(x => x.id == CommandID).ToList().Count == 1)
                    {
                        var addinDefinition = addinGUI.Value.CommandDefinition.Buttondefinition.ButtonCollection.Where(x => x.id == CommandID).ToList().First();

                        // Build up parameter for callback method
                        IParameterList ipar = new CParameterListClass();
                        // One input/output pair is made for each matching description and is
                        // passed by ref through preaction, callback and postaction, so whatever
                        // one step writes is visible to the next.
                        IParameterList opar = new CParameterListClass();

                        ///////////////////////////////////////////////////////////
                        // Indirect add of addin information

                        // EdgBarPageIdentifier
                        // Address document name attributes
                        if (addinDefinition.EdgeBars.Count > 0)
                        {
                            // Fields are named EdgeBar_0, EdgeBar_1, … in the order of the
                            // button's EdgeBars list, and each holds that page's identifier.
                            IStructure fenratraStructureEdgeBarPageInfo = new CStructureClass { Name = "EdgeBarPageIdentifier" };
                            for (int i = 0; i < addinDefinition.EdgeBars.Count; i++)
                            {
                                fenratraStructureEdgeBarPageInfo.Add(new CFieldClass
                                {
                                    Name = "EdgeBar_" + i.ToString(),
                                    Value = addinDefinition.EdgeBars[i].PageIdentifier
                                });
                            }
                            ipar.StructureCollection.Add(fenratraStructureEdgeBarPageInfo);
                        }
                        ///////////////////////////////////////////////////////////

                        if (string.IsNullOrWhiteSpace(addinDefinition.callbackMethod))
                        {
                            // Without a callback the whole chain for this description is skipped,
                            // preaction and postaction included, and the loop moves on to the next
                            // description.
                            MessageBox.Show("CyleRel:OnFenraTraCommandClick :: No callback method defined. Action canceled!");
                            continue;
                        }

                        // Always read the preaction script engine progID from
                        // XML definition
                        var actionscriptengine = addinGUI.Value.ScriptEngine;
                        var preAction = addinDefinition.Preaction;
                        // "Engine.Prog@Macro" splits into engine "Engine.Prog" and macro "Macro".
                        // Text with no '@', or with two or more (three or more parts), is run
                        // whole as the macro name on the description's engine.
                        if (addinDefinition.Preaction?.Contains("@") == true)
                        {
                            var parts = addinDefinition.Preaction.Split('@');
                            if (parts.Length == 2)
                            {
                                actionscriptengine = parts[0];
                                preAction = parts[1];
                            }
                        }

                        // Always read the postaction script engine progID from
                        // XML definition
                        var postactionscriptengine = addinGUI.Value.ScriptEngine;
                        var postAction = addinDefinition.PostAction;
                        // Same "engine@macro" rule as for the preaction, applied to PostAction.
                        if (addinDefinition.PostAction?.Contains("@") == true)
                        {
                            var parts = addinDefinition.PostAction.Split('@');
                            if (parts.Length == 2)
                            {
                                postactionscriptengine = parts[0];
                                postAction = parts[1];
                            }
                        }

                        // Read the execute callback script engine progID from
                        // XML FenraTraAddinGUI.Button/AlternateScriptEngine if the property
                        // has been set
                        var scriptengine = addinGUI.Value.ScriptEngine;
                        // AlternateScriptEngine changes only the engine of the main callback;
                        // preaction and postaction keep the engines worked out above.
                        if (!string.IsNullOrWhiteSpace(addinDefinition.AlternateScriptEngine))
                            scriptengine = addinDefinition.AlternateScriptEngine;

                        // Adding 'PreAction' callback capability>
                        if (!String.IsNullOrWhiteSpace(preAction))
                        {
                            Log?.WriteInfo("-> RunMacro PreAction " + actionscriptengine + "@" + preAction);
                            // The steps run in the order preaction, callback, postaction. An
                            // exception in any of them skips the rest of the chain and any
                            // remaining descriptions, and control goes to the catch.
                            RunMacroAddin(actionscriptengine, preAction, ref ipar, ref opar);
                            Log?.WriteInfo("<- RunMacro PreAction " + actionscriptengine + "@" + preAction);
                        }
                        // Adding 'PreAction' callback capability<
                        // Add parameters as provided by embedded structure
                        //
                        // Call callback method
                        Log?.WriteInfo("-> RunMacro " + scriptengine + "@" + addinDefinition.callbackMethod);
                        RunMacroAddin(scriptengine, addinDefinition.callbackMethod, ref ipar, ref opar);
                        Log?.WriteInfo("<- RunMacro " + scriptengine + "@" + addinDefinition.callbackMethod);
                        // Adding 'PostAction' callback capability>
                        if (!String.IsNullOrWhiteSpace(postAction))
                        {
                            Log?.WriteInfo("-> RunMacro PostAction " + postactionscriptengine + "@" + postAction);
                            RunMacroAddin(postactionscriptengine, postAction, ref ipar, ref opar);
                            Log?.WriteInfo("<- RunMacro PostAction " + postactionscriptengine + "@" + postAction);
                        }
                        // Adding 'PostAction' callback capability<
                    }
                    else
                        continue;
                }
            }
            catch (Exception ex)
            {
                // The user sees the full exception text and it is also logged; the finally block
                // then clears the guard so the next click can run.
                MessageBox.Show("CyleRel:OnFenraTraCommandClick :: Error in RunMacro call. " + ex.ToString());
                Log?.WriteError("Error in RunMacro call. " + ex.ToString());
            }
            finally
            {
                IsCallBackRunning = false;
            }
        }

        /// <summary>
        /// Called by Solid Edge when it is time to create the ribbon.  This method serves as the hook into the environment.
        /// </summary>
        /// <param name="controller">The controller.</param>
        /// <param name="environmentCategory">The environment category.</param>
        /// <param name="firstTime">if set to <c>true</c> [first time].</param>
        public void OnCreateRibbon(FenraTraSolidEdge.AddIn.RibbonController controller, Guid environmentCategory, bool firstTime)
        {
            // Create a ribbon.
            controller.AddFenraTraRibbon(environmentCategory, true);
        }
        /// <summary>
        /// There are special data structures for property grids
        /// A valid call via RunMacroAddin does check and update
        /// the PropertyGridData collection
        /// </summary>
        /// <param name="pInput">Input parameter data structure</param>
        private static void EnhancePropertyGridDataStructure(ref IParameterList pInput)
        {
            // Enhance structure for property grids
            if (pInput == default || UserControlParameter == default)
                return;

            // There are special data structures for property grids
            if (UserControlParameter.getTable("PropertyGrids") == default)
                return;

            // Process all property grid instances
            ITable propertyGrids = UserControlParameter.getTable("PropertyGrids");
            // Each row of the PropertyGrids table is a field collection of controls, and only
            // controls that carry Attributes are looked at.
            foreach (IFieldCollection controls in propertyGrids.FieldCollectionTable)
            {
                foreach (IField control in controls)
                {
                    if (control.Attributes == default) continue;
                    ////////////////////////////////////////////////////////////////////////
                    // (a) PropertyGrids
                    // Subtype attribute has to be specified in DataGridView
                    // Display property of XML tag
                    string structurename = control.Attributes.getItemByName2("Structurename");
                    // Both Structurename and Attribute must be non-blank; a control missing either
                    // is skipped.
                    string attribute = control.Attributes.getItemByName2("Attribute");
                    if (String.IsNullOrWhiteSpace(structurename) ||
                        String.IsNullOrWhiteSpace(attribute)) continue;
                    string subtype = control.Attributes.getItemByName2("Subtype");
                    IField subelem = null;
                    // The Subtype is matched by lower-case substring. For Structurename "Geo",
                    // Attribute "Width" and Subtype "StructureCollection", pInput gains a
                    // structure "Geo" holding a field "Width" with value "" unless they already
                    // exist.
                    if (subtype.ToLower().Contains("structurecollection"))
                    {
                        // Structure collections
                        if (pInput.StructureCollection.getItemByName(structurename) == default)
                        {
                            pInput.StructureCollection.Add(
                                new CStructureClass { Name = structurename });
                        }
                        // The structure is created first if needed, so this lookup always has a
                        // structure to search; a field that already exists keeps its value.
                        subelem = pInput.StructureCollection.getItemByName(structurename).getFieldByName(attribute);
                        if (subelem == default)
                        {
                            var structure = pInput.StructureCollection.getItemByName(structurename);
                            structure.Add(
                                new CFieldClass { Name = attribute, Value = "" });
                        }
                    }
                    else if (subtype.ToLower().Contains("fieldcollection"))
                    {
                        // Field collections
                        subelem = pInput.getFieldFromFieldCollection(attribute);
                        // Field-collection controls put the attribute straight into pInput's
                        // top-level fields with an empty value, again only when it is missing.
                        if (subelem == default)
                        {
                            pInput.FieldCollection.Add(
                                new CFieldClass { Name = attribute, Value = "" });
                        }
                    }
                    ////////////////////////////////////////////////////////////////////////
                }
            }
        }
        /// <summary>
        /// Single route for every macro call. It copies the shared PropertyGrids table into pInput,
        /// adds empty placeholders for each property-grid attribute, appends the user-control
        /// EdgeBarPageIdentifier structure and then calls RunMacro; both lists are passed by ref.
        /// </summary>
        internal static void RunMacroAddin(string progID, string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            // Put global connector data into parameter
            if (pInput != default)
            {
                // The table is copied only when user-control data was loaded and holds a
                // PropertyGrids table.
                if (UserControlParameter != default)
                {
                    if (UserControlParameter.getTable("PropertyGrids") != default)
                    {
                        // Only added when pInput has no PropertyGrids table yet, so the same input
                        // list passed in again does not get a second copy.
                        if (pInput.getTable("PropertyGrids") == default)
                            pInput.TableCollection.Add(UserControlParameter.getTable("PropertyGrids"));
                    }
                }
            }
            // Enhance property grid data structures
            EnhancePropertyGridDataStructure(ref pInput);
            // We have to add edgebarpages to the pInput, because each call of
            // a ScriptEngineSolidEdge:callback method may check, if there is a
            // settable EdgeBar control
            pInput.StructureCollection.Add(UserControlParameter.getStructure("EdgeBarPageIdentifier"));
            //
            // Call RunMacro on COM Connection
            FenraTraUtils.RunMacro(progID, methodName, ref pInput, ref pOutput);
        }
        /// <summary>
        /// Builds the same EdgeBar_0, EdgeBar_1, … structure as a button click, here from the pages
        /// of a tracked document; the document must already be registered with the document
        /// controller.
        /// </summary>
        internal IStructure GetAllEdgeBarPageIdentifier(SolidEdgeFramework.SolidEdgeDocument document)
        {
            // Address document name attributes
            FenraTraSolidEdgeDocument fenratraSolidEdgeDocument = _fenraTraSolidEdgeDocumentController.GetFenraTraSolidEdgeDocument(document);
            IStructure fenratraStructureEdgeBarPageInfo = new CStructureClass { Name = "EdgeBarPageIdentifier" };
            // An empty page list gives a structure with the right name and no fields.
            for (int i = 0; i < fenratraSolidEdgeDocument.EdgeBarPages.Count; i++)
            {
                fenratraStructureEdgeBarPageInfo.Add(new CFieldClass
                {
                    Name = "EdgeBar_" + i.ToString(),
                    Value = fenratraSolidEdgeDocument.EdgeBarPages[i].PageIdentifier
                });
            }
            return fenratraStructureEdgeBarPageInfo;
        }
        /// <summary>
        /// Returns the same object as the FenraTraSolidEdgeDocumentController property.
        /// </summary>
        internal FenraTraSolidEdgeDocumentController GetFenraTraSolidEdgeDocumentController()
        {
            return _fenraTraSolidEdgeDocumentController;
        }
        /// <summary>
        /// Called by Solid Edge when your add-in is loaded.
        /// </summary>
        /// <param name="Application">The application.</param>
        /// <param name="ConnectMode">The connect mode.</param>
        /// <param name="AddInInstance">The add in instance.</param>
        public void OnConnection(object Application, SeConnectMode ConnectMode, SolidEdgeFramework.AddIn AddInInstance)
        {
            // A failure anywhere in this block is logged and ends the setup, so later steps such
            // as event subscription and the start event do not happen.
            try
            {
                // Save reference to the SolidEdge Application object.
                _application = (SolidEdgeFramework.Application)Application;

                // Save reference to the SolidEdge AddIn instance object.
                _addInInstance = AddInInstance;

                // The Description will be shown in the Add-In Manager dialog box.
                // (See Information Tab - Description in the dialog box.)
                AddInEx.Description = string.Format("\n{0}", AddInEx.Description);

                _application = (SolidEdgeFramework.Application)Application;
                _addInInstance = AddInInstance;

                // Create ribbon controller for controlling ribbon creation.
                _ribbonController = new FenraTraSolidEdge.AddIn.RibbonController(this);

                // Create a new instance of a DocumentController. This object will be used to manage every
                // SolidEdgeDocument instance that is created or opened.
                _fenraTraSolidEdgeDocumentController = new FenraTraSolidEdgeDocumentController(this);

                // The dispatcher gets a back-reference to this add-in before it is handed to Solid
                // Edge on the next step.
                _dispatcher = new CyleRelDispatcher { FenraTraAddinDispatcher = this };

                // This sets the Object property to an instance of our AddIn object.
                // For Solid Edge to find this object it must be declared as ComVisible and a COM object.
                AddInInstance.Object = _dispatcher;


                // Get the total gui version over all plugins/scripts
                int guiversion_total = 0;
                // Adds up the numeric AddinGUIVersion of every description; versions "3" and "5"
                // give a GuiVersion of 8.
                var everything_is_fine = true;
                foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
                {
                    if (!string.IsNullOrWhiteSpace(addinGUI.Value.AddinGUIVersion))
                    {
                        // A non-numeric version makes Convert.ToInt32 throw FormatException, which
                        // lands in the outer catch and skips the rest of the connection setup.
                        guiversion_total += Convert.ToInt32(addinGUI.Value.AddinGUIVersion);
                    }
                    else
                    {
                        everything_is_fine = false;
                        Log?.WriteWarning("Missing property 'AddinGUIVersion' in CyleRel definition '" + addinGUI.Key);
                        // The loop stops at the first description without a version, and the sum
                        // is not used.
                        break;
                    }
                }
                if (everything_is_fine)
                {
                    AddInEx2.GuiVersion = guiversion_total;
                }
                else
                {
                    // When any version is missing, whole seconds since 1970-01-01 UTC are used
                    // instead, a value that is different on each load rather than a stable sum.
                    AddInEx2.GuiVersion = (int)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds;
                }
                // Solid Edge calls the event methods of this class only after these subscriptions.
                // The document controller is created before this point because the handlers use
                // it.
                _connectionPointController = new ConnectionPointController(this);
                _connectionPointController.AdviseSink<ISEApplicationEvents>(this.Application);
                _connectionPointController.AdviseSink<ISEFileUIEvents>(this.Application);
                _connectionPointController.AdviseSink<ISEShortCutMenuEvents>(this.Application);
                // Post Start event
                try
                {
                    // The start event is sent only when the property equals "true" exactly; the
                    // string comparison is case-sensitive, so "True" does not trigger it.
                    var eventname = "SolidEdgeEvent_StartNotify";
                    var doit = FenraTraUtils.GetProperty(eventname);
                    if (doit == "true")
                    {
                        IParameterList opar = new CParameterListClass();
                        IParameterList ipar = new CParameterListClass();
                        ipar.FieldCollection.AddField("EventName", eventname);

                        // Every engine gets the same ipar and opar, so a later engine sees
                        // anything an earlier one wrote into them.
                        foreach (var progID in ScriptEngineProgIDs)
                            RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                    }
                }
                catch (Exception)
                {
                    // This inner catch keeps a failing start event from reaching the outer catch;
                    // the connection stays set up.
                    Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_StartNotify'");
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Called by Solid Edge when your add-in is connected to a specific environment.
        /// </summary>
        /// <param name="EnvCatID">The env cat ID.</param>
        /// <param name="pEnvironmentDispatch">The p environment dispatch.</param>
        /// <param name="bFirstTime">if set to <c>true</c> [b first time].</param>
        public void OnConnectToEnvironment(string EnvCatID, object pEnvironmentDispatch, bool bFirstTime)
        {
            // If Solid Edge hands over a remoting transparent proxy, it is swapped for a direct
            // COM wrapper before the cast below.
            pEnvironmentDispatch = UnwrapTransparentProxy(pEnvironmentDispatch);
            SolidEdgeFramework.Environment environment = (SolidEdgeFramework.Environment)pEnvironmentDispatch;
            //
            var environmentCategory = new Guid(EnvCatID);

            // Create a new ribbon for the active environment.
            OnCreateRibbon(_ribbonController, environmentCategory, bFirstTime);
            // Loop for all item which are defined for context menu auto create

            foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                // A ribbon belongs to this environment when its environment text contains
                // EnvCatID, compared in upper case.
                List<global::BrileTia.FenraTraAddinGUI.Ribbon> ribbonCol = addinGUI.Value.CommandDefinition.Ribbondefinition.RibbonCollection.Where(x => x.environment.ToUpper().Contains(EnvCatID.ToUpper())).ToList();

                foreach (global::BrileTia.FenraTraAddinGUI.Ribbon ribbon in ribbonCol)
                {
                    foreach (global::BrileTia.FenraTraAddinGUI.ContextMenu item in ribbon.ContextMenuItems)
                    {
                        // The command ID returned by Solid Edge is stored on the item; BuildMenu
                        // later reads it to fill the shortcut menu, so it has values only for
                        // environments that have already connected.
                        item.InternApplicationCommandID = AddInEx2.AddCommand(EnvCatID, item.caption, item.id);
                    }
                }
            }
        }

        /// <summary>
        /// Called by Solid Edge when your add-in is unloaded.
        /// </summary>
        /// <param name="DisconnectMode">The disconnect mode.</param>
        public void OnDisconnection(SeDisconnectMode DisconnectMode)
        {
            // Post Exit event
            try
            {
                // The exit event runs first, while FenraTraUtils and ScriptEngineProgIDs are still
                // set, because both are cleared further down.
                var eventname = "SolidEdgeEvent_ExitNotify";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_ExitNotify'");
            }

            // Unload script engines
            if (ScriptEngineProgIDs != null)
            {
                // Each engine in the list is destroyed through the connector before the list
                // itself is dropped.
                foreach (var ScriptEngineProgID in ScriptEngineProgIDs)
                    FenraTraUtils.DestroyScriptEngine(ScriptEngineProgID);
            }
            ScriptEngineProgIDs = null;
            // Ends all three event subscriptions made in OnConnection.
            _connectionPointController.UnadviseAllSinks();
            _connectionPointController = null;

            // These properties are static, so clearing them affects every instance of the class.
            FenraTraGUIModel = null;
            _dispatcher = null;
            FenraTraUtils = null;
            if (_ribbonController != null)
            {
                try
                {
                    // Disposal errors are swallowed so that the document controller below is still
                    // disposed and both references are still cleared.
                    _ribbonController.Dispose();

                }
                catch
                {

                }
                _ribbonController = null;
            }
            if (_fenraTraSolidEdgeDocumentController != null)
            {
                try
                {
                    _fenraTraSolidEdgeDocumentController.Dispose();

                }
                catch
                {

                }
                _fenraTraSolidEdgeDocumentController = null;
            }
        }
        public void AfterActiveDocumentChange(object theDocument)
        {
            try
            {
                Log?.WriteDebug("");
                SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
                // Objects that are not Solid Edge documents are ignored, and the document
                // controller is not touched.
                if (document == null)
                {
                    return;
                };
                // The document is registered before the lookup further down, which needs it to be
                // known to the controller.
                _fenraTraSolidEdgeDocumentController.AddFenraTraSolidEdgeDocument(document);

                var eventname = "SolidEdgeEvent_AfterActiveDocumentChange";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    Log?.WriteDebug(eventname + " @ " + document.FullName);
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();

                    // Generic parent data structure
                    IStructure fenratraStructureParents = new CStructureClass { Name = "Parents" };
                    // The Parents structure is added to ipar before it is filled; it is filled
                    // through the same reference, so the script sees the full structure.
                    ipar.StructureCollection.Add(fenratraStructureParents);

                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelDoc", Value = theDocument });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelFullName", Value = document.FullName });
                    FenraTraSolidEdgeDocument fenratraSolidEdgeDocument = _fenraTraSolidEdgeDocumentController.GetFenraTraSolidEdgeDocument(document);
                    var parentnum = fenratraSolidEdgeDocument.Parents.Count;
                    for (int i = 0; i < parentnum; i++)
                        fenratraStructureParents.FieldCollection.AddField(fenratraSolidEdgeDocument.Parents[i].ToLower(), fenratraSolidEdgeDocument.Parents[i].ToLower());


                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including one in document registration, is only logged; Solid Edge
                // is not told.
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_AfterActiveDocumentChange'\n " + ex.ToString());
            }
        }
        /// <summary>
        /// Same pattern as the other event handlers: the configuration property named after the
        /// event must equal "true", and the script gets the event name and the command ID.
        /// </summary>
        public void AfterCommandRun(int theCommandID)
        {
            try
            {
                var eventname = "SolidEdgeEvent_AfterCommandRun";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "CommandID", Value = theCommandID });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_AfterCommandRun'");
            }
        }
        public void AfterDocumentOpen(object theDocument)
        {
            // Only the raw object goes to the script as ModelDoc; the cast result is not used in
            // the event data.
            SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
            try
            {
                var eventname = "SolidEdgeEvent_AfterDocumentOpen";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelDoc", Value = theDocument });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_AfterDocumentOpen'");
            }
        }
        public void AfterDocumentPrint(object theDocument, Int32 hDC, ref double ModelToDC, ref Int32 Rect)
        {
            SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
        }
        public void AfterDocumentSave(object theDocument)
        {
            try
            {
                SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
                var eventname = "SolidEdgeEvent_AfterDocumentSave";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelDoc", Value = theDocument });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_AfterDocumentSave'");
            }
        }
        public void AfterEnvironmentActivate(object theEnvironment)
        {
            SolidEdgeFramework.Environment environment = theEnvironment as SolidEdgeFramework.Environment;
        }
        public void AfterNewDocumentOpen(object theDocument)
        {
            SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
            // Registers new documents with the controller without raising a script event; there is
            // no try block, so a failure goes back to the caller.
            _fenraTraSolidEdgeDocumentController.AddFenraTraSolidEdgeDocument(document);
        }
        public void AfterNewWindow(object theWindow)
        {
            SolidEdgeFramework.Window window = theWindow as SolidEdgeFramework.Window;
            SolidEdgeDraft.SheetWindow sheetWindow = theWindow as SolidEdgeDraft.SheetWindow;
        }
        public void AfterWindowActivate(object theWindow)
        {
            SolidEdgeFramework.Window window = theWindow as SolidEdgeFramework.Window;
            SolidEdgeDraft.SheetWindow sheetWindow = theWindow as SolidEdgeDraft.SheetWindow;
        }

        #region ISEApplicationEvents
        /// <summary>
        /// The script gets the command ID before Solid Edge runs the command; as elsewhere,
        /// failures are only logged.
        /// </summary>
        public void BeforeCommandRun(Int32 theCommandID)
        {
            try
            {
                var eventname = "SolidEdgeEvent_BeforeCommandRun";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "CommandID", Value = theCommandID });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_BeforeCommandRun'");
            }
        }

        public void BeforeDocumentClose(object theDocument)
        {
            SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
            // The document is removed from tracking before the script event and outside the try,
            // so a failure here goes back to Solid Edge and the event is not sent.
            _fenraTraSolidEdgeDocumentController.RemoveFenraTraSolidEdgeDocument(document);
            try
            {
                var eventname = "SolidEdgeEvent_BeforeDocumentClose";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelDoc", Value = theDocument });
                    // For an object that is not a document, document is null and reading FullName
                    // throws; the catch then logs the error.
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelFullName", Value = document.FullName });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_BeforeDocumentClose'");
            }
        }
        public void BeforeDocumentPrint(object theDocument, Int32 hDC, ref double ModelToDC, ref Int32 Rect)
        {
            SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
        }
        public void BeforeDocumentSave(object theDocument)
        {
            try
            {
                SolidEdgeFramework.SolidEdgeDocument document = theDocument as SolidEdgeFramework.SolidEdgeDocument;
                var eventname = "SolidEdgeEvent_BeforeDocumentSave";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ModelDoc", Value = theDocument });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_BeforeDocumentSave'");
            }
        }
        public void BeforeEnvironmentDeactivate(object theEnvironment)
        {
            SolidEdgeFramework.Environment environment = theEnvironment as SolidEdgeFramework.Environment;
        }
        /// <summary>
        /// Sent to each engine when Solid Edge is about to quit, if the configuration property is
        /// "true".
        /// </summary>
        public void BeforeQuit()
        {
            try
            {
                var eventname = "SolidEdgeEvent_BeforeQuit";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);
                }
            }
            catch (Exception ex)
            {
                Log?.WriteError("Error in RunMacro call 'SolidEdgeEvent_BeforeQuit'");
            }
        }
        public void BeforeWindowDeactivate(object theWindow)
        {
            SolidEdgeFramework.Window window = theWindow as SolidEdgeFramework.Window;
            SolidEdgeDraft.SheetWindow sheetWindow = theWindow as SolidEdgeDraft.SheetWindow;
        }
        public void OnCreateInPlacePartUI(out string Filename, out string AppendToTitle, out string Template)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Lets scripts replace Solid Edge's New dialog. They put a name into the FileName and
        /// AppendToTitle fields of ipar and change ReturnValue. If ReturnValue is left at
        /// "E_NOTIMPL", or the event is off, NotImplementedException is thrown, which COM reports
        /// as E_NOTIMPL.
        /// </summary>
        public void OnFileNewUI(out string Filename, out string AppendToTitle)
        {
            try
            {
                var eventname = "SolidEdgeEvent_OnFileNewUI";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "FileName" });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "AppendToTitle" });
                    // ReturnValue starts at "E_NOTIMPL", so any other string written by a script
                    // counts as handled.
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ReturnValue", Value = "E_NOTIMPL" });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);

                    // The results are read back from ipar, not opar, so scripts must write them
                    // into these input fields.
                    Filename = ipar.getFieldFromFieldCollection("FileName").StringValue;
                    AppendToTitle = ipar.getFieldFromFieldCollection("AppendToTitle").StringValue;
                    if (ipar.getFieldFromFieldCollection("ReturnValue").StringValue == "E_NOTIMPL")
                        throw new NotImplementedException();
                }
                else
                    throw new NotImplementedException();
            }
            catch (NotImplementedException)
            {
                // Only NotImplementedException reaches the caller; other failures are logged below
                // and turned into the same exception.
                throw new NotImplementedException();
            }
            catch (Exception ex)
            {
                Log?.WriteError("Unknown error - " + ex.ToString());
                throw new NotImplementedException();
            }
        }
        /// <summary>
        /// Same contract as OnFileNewUI, applied to the Open dialog.
        /// </summary>
        public void OnFileOpenUI(out string Filename, out string AppendToTitle)
        {
            try
            {
                var eventname = "SolidEdgeEvent_OnFileOpenUI";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "FileName" });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "AppendToTitle" });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ReturnValue", Value = "E_NOTIMPL" });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);

                    Filename = ipar.getFieldFromFieldCollection("FileName").StringValue;
                    AppendToTitle = ipar.getFieldFromFieldCollection("AppendToTitle").StringValue;
                    if (ipar.getFieldFromFieldCollection("ReturnValue").StringValue == "E_NOTIMPL")
                        throw new NotImplementedException();
                }
                else
                    throw new NotImplementedException();
            }
            catch (NotImplementedException)
            {
                throw new NotImplementedException();
            }
            catch (Exception ex)
            {
                Log?.WriteError("Unknown error - " + ex.ToString());
                throw new NotImplementedException();
            }
        }
        public void OnFileSaveAsImageUI(out string Filename, out string AppendToTitle, ref int Width, ref int Height, ref SolidEdgeFramework.SeImageQualityType ImageQuality)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Same contract as OnFileNewUI, plus a ReturnValue of "CANCEL": both out values are then
        /// set to null and the method returns normally instead of throwing.
        /// </summary>
        public void OnFileSaveAsUI(out string Filename, out string AppendToTitle)
        {
            try
            {
                string ReturnValue = null;
                var eventname = "SolidEdgeEvent_OnFileSaveAsUI";
                var doit = FenraTraUtils.GetProperty(eventname);
                if (doit == "true")
                {
                    IParameterList opar = new CParameterListClass();
                    IParameterList ipar = new CParameterListClass();
                    ipar.FieldCollection.AddField("EventName", eventname);
                    ipar.FieldCollection.Add(new CFieldClass { Name = "FileName" });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "AppendToTitle" });
                    ipar.FieldCollection.Add(new CFieldClass { Name = "ReturnValue", Value = "E_NOTIMPL" });

                    foreach (var progID in ScriptEngineProgIDs)
                        RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref ipar, ref opar);

                    Filename = ipar.getFieldFromFieldCollection("FileName").StringValue;
                    AppendToTitle = ipar.getFieldFromFieldCollection("AppendToTitle").StringValue;
                    ReturnValue = ipar.getFieldFromFieldCollection("ReturnValue").StringValue;
                    if (ReturnValue == "E_NOTIMPL")
                        throw new NotImplementedException();
                    // InvalidOperationException marks the cancel path; one thrown inside the macro
                    // call takes the same path and also returns null names.
                    if (ReturnValue == "CANCEL")
                        throw new InvalidOperationException();
                }
                else
                    throw new NotImplementedException();
            }
            catch (NotImplementedException)
            {
                throw new NotImplementedException();
            }
            catch (InvalidOperationException)
            {
                // Out parameters must be assigned on every normal return, which is why both are
                // set to null here.
                Filename = null;
                AppendToTitle = null;
            }
            catch (Exception ex)
            {
                Log?.WriteError("Unknown error - " + ex.ToString());
                throw new NotImplementedException();
            }
        }
        public void OnPlacePartUI(out string Filename, out string AppendToTitle)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Fills the shortcut menu with the context-menu items of ribbons that match the
        /// environment, each paired with the command ID stored by OnConnectToEnvironment.
        /// </summary>
        public void BuildMenu(
            string EnvCatID, SolidEdgeFramework.ShortCutMenuContextConstants Context, object pGraphicDispatch, out Array MenuStrings, out Array CommandIDs)
        {
            // Empty arrays are the result for every context the switch below does not fill.
            MenuStrings = new string[0];
            CommandIDs = new int[0];
            Dictionary<string, int> shortcutContextMenu = new Dictionary<string, int>();
            // Loop for all item which are defined for context menu auto create

            foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                List<global::BrileTia.FenraTraAddinGUI.Ribbon> ribbonCol = addinGUI.Value.CommandDefinition.Ribbondefinition.RibbonCollection.Where(x => x.environment.ToUpper().Contains(EnvCatID.ToUpper())).ToList();

                foreach (global::BrileTia.FenraTraAddinGUI.Ribbon ribbon in ribbonCol)
                {
                    foreach (global::BrileTia.FenraTraAddinGUI.ContextMenu item in ribbon.ContextMenuItems)
                    {
                        // Captions must be unique across all matching ribbons, because
                        // Dictionary.Add throws on a repeated key and this method has no catch.
                        shortcutContextMenu.Add(item.caption, item.InternApplicationCommandID);
                    }
                }
            }

            // Only the view and feature-path-finder-document contexts get the items; all other
            // contexts return the empty arrays.
            switch (Context)
            {
                case ShortCutMenuContextConstants.seShortCutForView:
                case ShortCutMenuContextConstants.seShortCutForFeaturePathFinderDocument:
                    {
                        // Both arrays have the dictionary's size, and index i holds the caption
                        // and the command ID of the same entry.
                        MenuStrings = new string[shortcutContextMenu.Count];
                        CommandIDs = new int[shortcutContextMenu.Count];
                        for (int i = 0; i < shortcutContextMenu.Count; i++)
                        {
                            MenuStrings.SetValue(shortcutContextMenu.ElementAt(i).Key, i);
                            CommandIDs.SetValue(shortcutContextMenu.ElementAt(i).Value, i);
                        }
                        break;
                    }
                case ShortCutMenuContextConstants.seShortCutForFeaturePathFinder:
                case ShortCutMenuContextConstants.seShortCutForGraphicLocate:
                    {
                        // Do nothing
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }
        #endregion
        /// <summary>
        /// Runs during COM registration of the assembly and registers the class for the two listed
        /// environment categories, auto-connected.
        /// </summary>
        [ComRegisterFunction]
        public static void OnRegister(Type type)
        {
            string title = "FENRATRA SolidEdgeAddin";
            string summary = "FENRATRA SolidEdgeAddin";
            bool enabled = true;
            Guid[] environments = new[]
            {
                new Guid("26618394-09D6-11d1-BA07-080036230602"), // Base
                new Guid("BAD41B8D-18FF-42c9-9611-8A00E6921AE8")  // Part
            };
            try
            {
                Register(type, title, summary, enabled, environments);
            }
            catch (Exception ex)
            {
                // Registration errors are not rethrown; they are shown with the stack trace as the
                // text and the exception as the caption.
                MessageBox.Show(ex.StackTrace, ex.ToString());
            }
        }
        /// <summary>
        /// Runs during COM unregistration and removes the whole CLSID key of this class.
        /// </summary>
        [ComUnregisterFunction]
        public static void OnUnregister(Type type)
        {
            Unregister(type);
        }
        /// <summary>
        /// Settings-based overload: categories, enabled flag and environments come from the
        /// settings, and there is a title and a summary for each culture key given.
        /// </summary>
        protected static void Register(FenraTraSolidEdge.AddIn.RegistrationSettings settings)
        {
            Type t = settings.Type;
            Assembly assembly = t.Assembly;

            RegisterImplementedCategories(t, settings.ImplementedCategories);
            RegisterOptions(t, settings.Enabled);
            RegisterEnvironments(t, settings.Environments.ToArray());

            CultureInfo currentCulture = CultureInfo.CurrentCulture;
            // Register Titles
            foreach (var title in settings.Titles)
            {
                RegisterTitle(t, title.Key, title.Value);
            }
            // Register Summaries
            foreach (var summary in settings.Summaries)
            {
                RegisterSummary(t, summary.Key, summary.Value);
            }
        }
        /// <summary>
        /// Convenience overload that always registers the add-in as enabled.
        /// </summary>
        protected static void Register(Type type, string title, string summary, Guid[] environments)
        {
            Register(type, title, summary, true, environments);
        }

        /// <summary>
        /// Registers a fixed implemented category, then AutoConnect and the environments, and
        /// writes title and summary under the current culture's LCID only.
        /// </summary>
        protected static void Register(Type type, string title, string summary, bool enabled, Guid[] environments)
        {
            Assembly assembly = type.Assembly;

            // The Following Guid causes this add-in to be loaded when the program is started.
            Guid[] implementedCategories = new[]
            {   new Guid("26B1D2D1-2B03-11d2-B589-080036E8B802") };
            RegisterImplementedCategories(type, implementedCategories);

            RegisterOptions(type, enabled);
            RegisterEnvironments(type, environments);

            CultureInfo currentCulture = CultureInfo.CurrentCulture;
            RegisterTitle(type, currentCulture, title);
            RegisterSummary(type, currentCulture, summary);
        }

        protected static void Unregister(Type t)
        {
            // Delete the key instead of trying to figure out which portions to remove.
            string keyPath = string.Format(@"CLSID\{0}", t.GUID.ToRegistryString());
            // Passing false means that a key which is already gone raises no exception.
            Registry.ClassesRoot.DeleteSubKeyTree(keyPath, false);
        }

        /// <summary>
        /// CreateSubKey opens the key if it exists and creates it if it does not, returning it
        /// writable; each caller disposes it.
        /// </summary>
        static RegistryKey CreateBaseKey(Guid guid)
        {
            string keyPath = string.Format(@"CLSID\{0}", guid.ToRegistryString());
            return Registry.ClassesRoot.CreateSubKey(keyPath);
        }
        /// <summary>
        /// Each environment becomes an empty subkey under Environment Categories; the key's
        /// presence is all the information stored.
        /// </summary>
        private static void RegisterEnvironments(Type t, Guid[] environments)
        {
            using (RegistryKey clsid = CreateBaseKey(t.GUID))
            {
                foreach (Guid environmentCategory in environments)
                {
                    string subKeyPath = string.Format(@"Environment Categories\{0}", environmentCategory.ToRegistryString());
                    using (RegistryKey subkey = clsid.CreateSubKey(subKeyPath)) { }
                }
            }
        }
        /// <summary>
        /// Each category becomes an empty subkey under Implemented Categories, in the same way as
        /// the environments.
        /// </summary>
        private static void RegisterImplementedCategories(Type t, Guid[] categoryGuids)
        {
            using (RegistryKey clsid = CreateBaseKey(t.GUID))
            {
                foreach (Guid categoryGuid in categoryGuids)
                {
                    string subKeyPath = string.Format(@"Implemented Categories\{0}", categoryGuid.ToRegistryString());
                    using (RegistryKey subkey = clsid.CreateSubKey(subKeyPath)) { }
                }
            }
        }
        private static void RegisterOptions(Type t, bool autoConnect)
        {
            using (RegistryKey clsid = CreateBaseKey(t.GUID))
            {
                // An int passed to SetValue is stored as a DWORD: 1 when enabled, 0 otherwise.
                clsid.SetValue("AutoConnect", autoConnect ? 1 : 0);
            }
        }
        private static void RegisterTitle(Type t, CultureInfo culture, string title)
        {
            // The LCID is written as four hex digits with leading zeros removed: 1033 becomes
            // "0409" and then "409", and 1031 becomes "407".
            string lcidKey = culture.LCID.ToString("X4");
            lcidKey = lcidKey.TrimStart(new char[] { '0' });

            using (RegistryKey clsid = CreateBaseKey(t.GUID))
            {
                // The title is stored as a value named by that LCID string directly under the
                // CLSID key.
                clsid.SetValue(lcidKey, title);
            }
        }
        private static void RegisterSummary(Type t, CultureInfo culture, string summary)
        {
            string lcidKey = culture.LCID.ToString("X4");
            lcidKey = lcidKey.TrimStart(new char[] { '0' });

            using (RegistryKey clsid = CreateBaseKey(t.GUID))
            using (RegistryKey summaryKey = clsid.CreateSubKey("Summary"))
            {
                // Summaries use the same LCID value name, but under a Summary subkey.
                summaryKey.SetValue(lcidKey, summary);
            }
        }
        public SolidEdgeFramework.Application Application
        {
            get { return _application; }
        }
        public SolidEdgeFramework.ISEAddInEx AddInEx
        {
            // `as` yields null when the add-in object lacks this interface or is not set yet.
            get { return _addInInstance as SolidEdgeFramework.ISEAddInEx; }
        }
        public SolidEdgeFramework.ISEAddInEx2 AddInEx2
        {
            get { return _addInInstance as SolidEdgeFramework.ISEAddInEx2; }
        }
        public SolidEdgeFramework.ISolidEdgeBarEx EdgeBarEx
        {
            get
            {
                return _addInInstance as SolidEdgeFramework.ISolidEdgeBarEx;
            }
        }
        public SolidEdgeFramework.ISolidEdgeBarEx2 EdgeBarEx2
        {
            get
            {
                return _addInInstance as SolidEdgeFramework.ISolidEdgeBarEx2;
            }
        }
        public FenraTraSolidEdgeDocumentController FenraTraSolidEdgeDocumentController
        {
            get { return _fenraTraSolidEdgeDocumentController; }
        }
        public Guid Guid
        {
            // Parses the add-in object's GUID string on every call.
            get { return new Guid(_addInInstance.GUID); }
        }
        public Version SolidEdgeVersion
        {
            // Parses Solid Edge's version string on every call; the Version constructor throws for
            // text that is not in version format.
            get { return new Version(_application.Version); }
        }
        private bool IsDefaultAppDomain
        {
            get { return AppDomain.CurrentDomain.IsDefaultAppDomain(); }
        }
        private bool IsIsolatedAppDomain
        {
            get { return !AppDomain.CurrentDomain.IsDefaultAppDomain(); }
        }
        /// <summary>
        /// Resolves references the runtime could not find by itself. An assembly already loaded
        /// with the same full name is reused; otherwise the DLL is looked for under the
        /// fenraTraRootDir bin folder for the process bitness.
        /// </summary>
        private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Any name containing "resource" (satellite resource assemblies, for example) is left
            // to other resolvers by returning null.
            if (args.Name.ToLower().Contains("resource") == true)
                return null;
            try
            {
                AssemblyName assemblyName = new AssemblyName(args.Name);
                var rootDir = System.Environment.GetEnvironmentVariable("fenraTraRootDir");
                var assemblyPath = Path.Combine(rootDir, "bin\\" + (System.Environment.Is64BitProcess ? "x64" : "x86") + "\\" + assemblyName.Name + ".dll");
                Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
                // Matches on the full name, so the same simple name with another version or key is
                // not reused.
                List<Assembly> assemblies_resolved = assemblies.Where(x => x.FullName == assemblyName.FullName).ToList();
                for (int i = 0; i < assemblies_resolved.Count; i++)
                {
                    Assembly loadedAssembly = assemblies_resolved[i];
                    Log?.WriteInfo(string.Format("({0}) {1} already loaded from {2}", i, assemblyName.Name, loadedAssembly.Location));
                }
                if (assemblies_resolved.Count > 0)
                {
                    return assemblies_resolved.First();
                }
                // Assembly.LoadFrom is used only when the file exists; otherwise a warning is
                // logged and null tells the runtime the reference is unresolved.
                if (File.Exists(assemblyPath))
                {
                    Log?.WriteInfo(assemblyName.Name + " loaded from " + assemblyPath);
                    return Assembly.LoadFrom(assemblyPath);
                }
                else
                {
                    Log?.WriteWarning(assemblyName.Name + " could not be loaded from " + assemblyPath);
                    return null;
                }
            }
            catch (Exception ex)
            {
                // Any failure while resolving is logged and reported as unresolved.
                Log?.WriteError(ex.ToString());
                return null;
            }
        }
        /// <summary>
        /// If the object is a remoting transparent proxy, its IUnknown is taken and wrapped again
        /// as a direct COM object; any other object is returned as it is.
        /// </summary>
        private Object UnwrapTransparentProxy(object rcw)
        {
            if (RemotingServices.IsTransparentProxy(rcw))
            {
                // GetIUnknownForObject adds a reference, which the finally block releases once the
                // new wrapper holds its own.
                IntPtr iUnknown = Marshal.GetIUnknownForObject(rcw);
                try
                {
                    return Marshal.GetObjectForIUnknown(iUnknown);
                }
                finally
                {
                    Marshal.Release(iUnknown);
                }
            }
            return rcw;
        }
        /// <summary>
        /// Generic form of the unwrap. On the proxy path a wrong type throws InvalidCastException,
        /// while on the direct path `as` returns null instead.
        /// </summary>
        private TInterface UnwrapTransparentProxy<TInterface>(object rcw) where TInterface : class
        {
            if (RemotingServices.IsTransparentProxy(rcw))
            {
                IntPtr iUnknown = Marshal.GetIUnknownForObject(rcw);
                try
                {
                    return (TInterface)Marshal.GetObjectForIUnknown(iUnknown);
                }
                finally
                {
                    Marshal.Release(iUnknown);
                }
            }
            return rcw as TInterface;
        }
        public virtual string NativeResourcesDllPath
        {
            // Uses the runtime type, so a subclass in another assembly reports that assembly's
            // location.
            get { return this.GetType().Assembly.Location; }
        }
    }
}
