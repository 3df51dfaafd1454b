/*
 * Bridges SOLIDWORKS PDM vault commands to scripting engines configured through XPLM. When the
 * XPlmRootDir environment variable is set, the constructor hooks assembly resolution, and Init
 * reads the configuration, menu files, menu and task entries and engine ProgIDs into shared
 * fields. The host then calls GetAddInInfo, which stores the vault and registers permitted menu
 * items and configured hooks. Afterwards it calls OnCmd, which dispatches by command type. Event
 * handlers run once per engine ProgID under their own method name, while menu and task handlers
 * run the matching entry's engine and callback. A script's ErrorMessage output sets the command's
 * cancel flag and is reported as an error.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.Linq;

using System.IO;

using EPDM.Interop.epdm;

using XPlmComService;
using XPlmComDataTypes;
using XPlmComConnector;

namespace PDMPAddin
{

    /// <summary>
    /// Implements IEdmAddIn5, so the PDM host first calls GetAddInInfo to identify the add-in and
    /// collect its commands, then calls OnCmd for each command it delivers. Init must finish
    /// without error before GetAddInInfo runs, because m_Init gates all menu and hook registration.
    /// The fields set by Init and GetAddInInfo are read by every later command.
    /// </summary>
    public class CPDMPAddin : IEdmAddIn5
    {
        // Members

        #region members

        // Xpulm members to get access to the utilities
        private CPDMPLogging m_Log;
        /// <summary>
        /// Helper that loads menu and task entries, reads the Callback_ event properties, decides
        /// whether CAD must be started and returns the command data table that RunMacro attaches to
        /// each script call.
        /// </summary>
        private CPDMPAddinUtilities m_AddinUtilities;
        /// <summary>
        /// Menu configuration file names taken from the PDMWorksMenuFiles property. Each name is
        /// stored with itself as key and value, and the collection is handed to GetMenu and
        /// GetTask.
        /// </summary>
        private IFieldCollection m_pMenuFiles;
        private IGlobalService m_GlobalService;
        /// <summary>
        /// XPLM utilities object. It serves as configuration reader, as message lookup by key and
        /// as the local RunMacro path. The core RunMacro creates a new one if this is still null.
        /// </summary>
        private IXPlmUtilities m_pUtilities;

        /// <summary>
        /// Method name handed to the scripting engine for menu and event calls, while the actual
        /// handler or callback name travels in the MethodName input field. Task runs bypass this
        /// value and pass the entry's callback as the method name itself.
        /// </summary>
        private string m_DefaultMethodname = "exProcToInProc";
        
        // List from all menu points.
        private CPDMPMenuCollection m_pMenuCollection;
        /// <summary>
        /// Task entries, looked up by MenuString in OnTaskSetupButton and by CmdID in OnTaskRun.
        /// The entries registered as menu commands are kept apart in m_pMenuCollection.
        /// </summary>
        private CPDMPMenuCollection m_pTaskMenuCollection;

        // Attribute member variables
        private string m_ScriptengineAttributName = "Scriptengine";
        /// <summary>
        /// These keys name the values that OnTaskSetupButton saves in a task's properties and that
        /// OnTaskSetup and OnTaskRun read back. Renaming one leaves values already saved under the
        /// old key unreadable to existing tasks.
        /// </summary>
        private string m_CmdIDAttributName = "CmdID";
        private string m_MethodAttributName = "Method";
        private string m_MenuItemAttributName = "MenuItem";
        private string m_TargetFormatAttributName = "TargetFormat";

        // some general member variables - PDM
        private IEdmVault5 m_Vault;
        /// <summary>
        /// Vault name copied in GetAddInInfo and sent to every script as the Vault input field. It
        /// stays null until the host has passed a vault.
        /// </summary>
        private string m_Vaultname;

        // Xplm stuff
        private string m_RootDir;
        /// <summary>
        /// Language code passed to GetMenu and GetTask. It starts as EN in the constructor and is
        /// replaced by the Language property in Init.
        /// </summary>
        private string m_Language;

        // other stuff
        private bool m_Init;
        /// <summary>
        /// Engine ProgIDs filled by GetMenu and GetTask through their ref parameter. The
        /// one-argument RunMacro runs each event once per entry, in list order.
        /// </summary>
        private List<string> m_pProgIDs;
        /// <summary>
        /// Setup page created in OnTaskSetup and read in OnTaskSetupButton, so the OK handling
        /// depends on an earlier setup call on this same instance.
        /// </summary>
        private CPDMPTaskSetupPage m_SetupPage;

        #endregion


        // Constructor

        # region Constructor

        public CPDMPAddin()
        {
            // Logged before anything else, so the init log records construction even when the
            // environment variable is missing or a later step fails. HandleCritical swallows its
            // own errors.
            HandleCritical("CPDMPAddin constuctor");
            // Without XPlmRootDir the constructor skips assembly resolution, logging, utilities
            // and Init. m_Init then stays false and GetAddInInfo registers no menu items or hooks.
            if (!string.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("XPlmRootDir")))
            {
                // Registered before Init creates the XPLM utilities, so dependencies that default
                // probing cannot find are offered from the root's bin folder by
                // CurrentDomain_AssemblyResolve.
                AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);

                m_Log = new CPDMPLogging();
                m_AddinUtilities = new CPDMPAddinUtilities();

                // Fallback language that stays in effect if Init fails before it reads the
                // Language property.
                m_Language = "EN"; 

                // Xplm: Xml Configuration files
                Init();
            }
        }

        /// <summary>
        /// Loads the configuration in a fixed order: root directory, XML configuration files,
        /// Language, the menu file list, then menus and tasks. A missing root, language or menu
        /// file property throws a message looked up by key. Every exception goes to Errorhandler
        /// with a null vault and window handle 0, since GetAddInInfo has not yet run, and m_Init
        /// stays false.
        /// </summary>
        private void Init()
        {
        
            try
            {
                
                // Created first because every later step, including the error messages, is read
                // through this object.
                m_pUtilities = new CXPlmUtilitiesClass();

                m_RootDir = m_pUtilities.GetRootDir();

                // An empty root directory stops Init here, before any configuration file is read.
                if (string.IsNullOrEmpty(m_RootDir))
                {
                    throw new System.Exception(m_pUtilities.GetMessage("PDMP0045"));
                }

                // Config utilities for xml file reading
                // load the configuration properties from plm.xml  
                m_pUtilities.ReadXmlConfigurationFiles();


                //language are required german or english
                if (string.IsNullOrEmpty(m_pUtilities.GetProperty("Language")))
                {
                    throw new System.Exception(m_pUtilities.GetMessage("PDMP0046"));
                }

                // Assigned only after the emptiness check above, so this path never leaves
                // m_Language empty.
                m_Language = m_pUtilities.GetProperty("Language");

                // menu configuration files are required
                if (string.IsNullOrEmpty(m_pUtilities.GetProperty("PDMWorksMenuFiles")))
                {
                    throw new System.Exception(m_pUtilities.GetMessage("PDMP0047"));
                }

                m_pMenuFiles = new CFieldCollectionClass();
                // Splitting on semicolons keeps empty pieces. For example, "a.xml;b.xml;" yields
                // a.xml, b.xml and an empty name, and each is added as its own field.
                foreach (string f in m_pUtilities.GetProperty("PDMWorksMenuFiles").Split(";".ToCharArray()))
                {
                    m_pMenuFiles.AddField(f, f);
                }
                

                // load the menu and the task properties
                m_pMenuCollection = m_AddinUtilities.GetMenu(m_pUtilities, m_RootDir, m_Language, ref m_pProgIDs, m_pMenuFiles);
                // GetMenu and GetTask both receive m_pProgIDs by ref, and the list as it stands
                // after GetTask is the one that event calls iterate.
                m_pTaskMenuCollection = m_AddinUtilities.GetTask(m_pUtilities, m_RootDir, m_Language, ref m_pProgIDs, m_pMenuFiles);

                // Set only after every step above has succeeded. Any earlier throw jumps to the
                // catch with this still false.
                m_Init = true;
            }

            
            catch (System.Exception ex)
            {
                // Reported with window handle 0, and m_Vault is still null at this point of
                // construction.
                CPDMPAddinUtilities.Errorhandler(ex, m_Vault, m_pUtilities, 0);
            }


        }

        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                
                // Requests whose name contains "resource" in any letter case are declined at once,
                // so resource lookups never probe the bin folder.
                if (args.Name.ToLower().Contains("resource")) { return null; }
                var assemblyName = new AssemblyName(args.Name);

                // Only the simple name is used for the file, so version, culture and key in the
                // request do not change the probed path.
                var location = Path.Combine(System.Environment.GetEnvironmentVariable("xPlmRootDir")
                    , @"bin\" + (Environment.Is64BitProcess ? "x64" : "x86") + @"\" + assemblyName.Name + ".dll");

                // Full names are compared as exact strings. A loaded copy with another version or
                // public key token does not match, and the file on disk is tried instead.
                var loadedAssemblies = AppDomain.CurrentDomain.GetAssemblies().Where(x => x.FullName == assemblyName.FullName).ToList();

                for (int i = 0; i < loadedAssemblies.Count; i++)
                {
                    var pAssembly = loadedAssemblies[i];
                    // Every match is logged with its index and location before the first one is
                    // returned.
                    HandleCritical(string.Format("({0}) {1} already loaded from {2}", i, assemblyName.Name, pAssembly.Location));

                }

                // An already loaded match is preferred, and File.Exists is checked only when none
                // is loaded.
                if (loadedAssemblies.Count > 0) { return loadedAssemblies.First(); }
                else if (File.Exists(location))
                {
                    HandleCritical(string.Concat(assemblyName.Name, " loaded from ", location));
                    // LoadFrom uses the load-from context, so the assembly's own dependencies can
                    // also be found in the same folder.
                    return Assembly.LoadFrom(location);
                }
                else { HandleCritical(string.Concat(assemblyName.Name, " could not be loaded from ", location)); return null; }
            }
            catch (System.Exception ex)
            {

                // Any error ends in null, so a failed lookup never throws back into the runtime's
                // resolution.
                HandleCritical(ex.ToString());
                return null;
            }
        }
        /// <summary>
        /// Linear search of the domain's loaded assemblies for an exact full-name match. pAssembly
        /// is cleared first and holds the match only when true is returned. Errors are logged to
        /// the init log and rethrown.
        /// </summary>
        private bool IsAssemblyLoaded(string fullName, ref Assembly pAssembly)
        {
            try
            {

                pAssembly = null;
                foreach (System.Reflection.Assembly a in AppDomain.CurrentDomain.GetAssemblies())
                {
                    if (a.FullName == fullName)
                    {
                        pAssembly = a;
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception ex)
            {
                HandleCritical(ex);
                throw;
            }

        }

        /// <summary>
        /// Logs the exception's full text, which includes its stack trace.
        /// </summary>
        private void HandleCritical(Exception ex) {HandleCritical(ex.ToString()); }
        /// <summary>
        /// Appends a timestamped line to xplm_&lt;assembly name&gt;.init.log in an XPLM folder one
        /// level above the directory named by the appdata environment variable. It does not need
        /// m_Log, so it can report from the constructor and from assembly resolution. Every error,
        /// including an unwritable folder, is swallowed so that logging never breaks loading.
        /// </summary>
        private void HandleCritical(string message)
        {
            try
            {
                string folder = Environment.GetEnvironmentVariable("appdata") + "\\..\\XPLM";

                

                string path = Path.Combine(folder, "xplm_" + System.Reflection.Assembly.GetAssembly(typeof(CPDMPAddin)).GetName().Name + ".init.log");
                // CreateDirectory does nothing when the folder already exists, so calling it on
                // every message is harmless.
                Directory.CreateDirectory(folder);
                // Line format is "<local time> - <message>", one message per line.
                File.AppendAllText(path, string.Format("{0} - {1}", DateTime.Now, message) + Environment.NewLine);

            }
            catch (Exception)
            {
                
            }
        }

        # endregion

        #region IEdmAddIn5 Members

        #region GetAddInInfo()
        /// <summary>
        /// The host calls this to identify the add-in and collect its commands. The vault passed
        /// here becomes the one used for error reporting and for the Vault script field. Menu items
        /// and hooks are registered only when Init completed, so a failed configuration yields an
        /// add-in that reports its identity but registers no commands.
        /// </summary>
        public void GetAddInInfo(ref EdmAddInInfo poInfo, IEdmVault5 poVault, IEdmCmdMgr5 poCmdMgr)
        {
            try
            {
                // Stays null when no vault is passed, so every menu entry restricted to a user is
                // then skipped.
                string User = null;

                // annouce the PelmeFen
                poInfo.mbsAddInName = "SOLIDWORKS PDM Addin";
                poInfo.mbsCompany = "Example Vendor Ltd";
                poInfo.mbsDescription = "support menu items, events and tasks";
                poInfo.mlAddInVersion = 1;
                poInfo.mlRequiredVersionMajor = 18;
                poInfo.mlRequiredVersionMinor = 0;

                // get the vault
                if (poVault != null)
                {
                    // Kept for Errorhandler calls, while its name feeds the Vault input field of
                    // every later script call.
                    m_Vault = poVault;
                    m_Vaultname = poVault.Name;

                    // get the user indentification
                    User = ((IEdmUserMgr5)poVault).GetLoggedInUser().Name;
                }

                if (m_Init == true)
                {
                    // Register the menu items
                    if (m_pMenuCollection != null)
                    {
                        // Each entry is checked on its own. Only entries of type "menuitem" that
                        // pass the user check become commands, and other types are ignored here.
                        foreach (CPDMPMenu p in m_pMenuCollection.List)
                        {
                            int MenuId;
                            int PDMPMenuFlags;
                            string MenuString;
                            string MenuType;
                            string StatusBarHelp;
                            int ToolbarButtonIndex;
                            int ToolbarImageID;
                            string ToolbarToolTip;
                            string CheckUser;
                            // Defaults to true so that entries without a User value appear for
                            // everyone.
                            bool Check = true;

                            // Handle xplm parameters
                            // Parameter fpr PDM hooks
                            // Alterable Parameters
                            MenuId = p.CmdID;
                            PDMPMenuFlags = p.PDMPMenuFlags;
                            MenuString = p.MenuString;
                            MenuType = p.MenuType;
                            StatusBarHelp = p.StatusBarHelp;
                            ToolbarButtonIndex = p.ToolbarButtonIndex;
                            ToolbarImageID = p.ToolbarImageID;
                            ToolbarToolTip = p.ToolbarToolTip;
                            CheckUser = p.User;

                            // A non-empty User restricts the entry to the logged-in user with
                            // exactly that name. The comparison is ordinal and case-sensitive, so
                            // "Admin" does not match "admin".
                            if (!string.IsNullOrEmpty(CheckUser))
                            {
                                if (CheckUser != User) { Check = false; }
                            }

                            // MenuType must equal "menuitem" exactly, including letter case.
                            if (MenuType == "menuitem")
                            {
                                // check the users
                                if (Check == true)
                                {
                                    // The CmdID given here comes back as poCmd.mlCmdID when the
                                    // command is chosen, and OnMenu matches entries on it.
                                    poCmdMgr.AddCmd(MenuId, MenuString, PDMPMenuFlags, StatusBarHelp, ToolbarToolTip, ToolbarButtonIndex, ToolbarImageID);
                                }
                            } // if (MenuType == "menuitem")
                        }// foreach

                    } // if (m_pMenuCollection != null)

                    // Register the hooks
                    //---------

                    // Menu hooks
                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_Menu") == true)
                    {
                        // Each hook below is added only when GetEventProperty returns true for the
                        // property named Callback_ plus the hook's type name. When adding a hook,
                        // keep the property name, the hook type and the OnCmd case in step.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_Menu);
                    }

                    // Prohooks
                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_SerialNo") == true)
                    {
                        // Serial number hook, dispatched to OnSerialNo, which forwards it to the
                        // scripts like the other events.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_SerialNo);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreLock") == true)
                    {
                        // Lock and unlock hooks come in pre and post pairs. Each half has its own
                        // property, so a configuration may enable only one side.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreLock);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostLock") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostLock);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreUnlock") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreUnlock);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostUnlock") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostUnlock);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreUndoLock") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreUndoLock);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostUndoLock") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostUndoLock);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreState") == true)
                    {
                        // State change hooks, dispatched to OnPreState and OnPostState.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreState);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostState") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostState);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreAdd") == true)
                    {
                        // File add hooks. From here on the file and folder operations follow the
                        // same pre and post pairing as the lock hooks.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreAdd);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostAdd") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostAdd);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreDelete") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreDelete);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostDelete") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostDelete);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreRename") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreRename);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostRename") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostRename);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreShare") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreShare);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostShare") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostShare);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreCopy") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreCopy);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostCopy") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostCopy);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreMove") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreMove);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostMove") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostMove);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_InstallAddIn") == true)
                    {
                        // Install and uninstall hooks, dispatched to OnInstallAddin and
                        // OnUninstallAddin.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_InstallAddIn);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_UninstallAddIn") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_UninstallAddIn);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreGet") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreGet);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostGet") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostGet);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreAddFolder") == true)
                    {
                        // Folder operation hooks, kept separate from the file hooks so that folder
                        // events can be enabled on their own.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreAddFolder);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostAddFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostAddFolder);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreDeleteFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreDeleteFolder);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostDeleteFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostDeleteFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreRenameFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreRenameFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostRenameFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostRenameFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreMoveFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreMoveFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostMoveFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostMoveFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PreCopyFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PreCopyFolder);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_PostCopyFolder") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_PostCopyFolder);
                    }

                    // Card hooks
                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_CardButton") == true)
                    {
                        // Card hooks route button presses, input changes and list source queries
                        // to the card handlers, which forward them to the scripts.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_CardButton);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_CardInput") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_CardInput);
                    }

                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_CardListSrc") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_CardListSrc);
                    }

                    // Task functions
                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_TaskRun") == true)
                    {
                        // Task hooks route to the task handlers: setup builds the page, the setup
                        // button saves the choice, and run executes it.
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_TaskRun);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_TaskSetup") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_TaskSetup);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_TaskSetupButton") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_TaskSetupButton);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_TaskLaunch") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_TaskLaunch);
                    }


                    if (m_AddinUtilities.GetEventProperty(m_pUtilities, "Callback_EdmCmd_TaskLaunchButton") == true)
                    {
                        poCmdMgr.AddHook(EdmCmdType.EdmCmd_TaskLaunchButton);
                    }
                }// if (m_Init == true)
            }

            catch (System.Exception ex)
            {
                // Registration stops at the failing step, and this code does not remove hooks that
                // were added before it.
                CPDMPAddinUtilities.Errorhandler(ex,m_Vault, m_pUtilities, 0);
            }
        }
        #endregion

        #region OnCmd()

        /// <summary>
        /// Single entry point for every command the host delivers. It dispatches on meCmdType to
        /// one handler per type, and command types without a case are ignored. Handler exceptions,
        /// including script ErrorMessage results, end in the catch below, where they are logged at
        /// level 1 and passed to Errorhandler with the command's parent window.
        /// </summary>
        public void OnCmd(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {

            MethodBase m = null;

            try
            {
                m = MethodInfo.GetCurrentMethod();
                // Log levels nest: OnCmd logs at 1, handlers at 2, executeAddinFunction at 3 and
                // its call messages at 4.
                m_Log.logStart(m, 1);

                switch (poCmd.meCmdType)
                {
                    case EdmCmdType.EdmCmd_Menu:
                        {
                            OnMenu(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_CardButton:
                        {
                            OnCardButton(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_CardInput:
                        {
                            OnCardInput(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_CardListSrc:
                        {
                            OnCardListSrc(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_InstallAddIn:
                        {
                            OnInstallAddin(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostAdd:
                        {
                            OnPostAdd(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostAddFolder:
                        {
                            OnPostAddFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostCopy:
                        {
                            OnPostCopy(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostCopyFolder:
                        {
                            OnPostCopyFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostDelete:
                        {
                            OnPostDelete(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostDeleteFolder:
                        {
                            OnPostDeleteFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostGet:
                        {
                            OnPostGet(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostLabel:
                        {
                            OnPostLabel(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostLabelAddItem:
                        {
                            OnPostLabelAddItem(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostLabelDelete:
                        {
                            OnPostLabelDelete(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostLabelModify:
                        {
                            OnPostLabelModify(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostLock:
                        {
                            OnPostLock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostMove:
                        {
                            OnPostMove(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostMoveFolder:
                        {
                            OnPostMoveFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostRename:
                        {
                            OnPostRename(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostRenameFolder:
                        {
                            OnPostRenameFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostShare:
                        {
                            OnPostShare(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostState:
                        {
                            OnPostState(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostUndoLock:
                        {
                            OnPostUndoLock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PostUnlock:
                        {
                            OnPostUnlock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreAdd:
                        {
                            OnPreAdd(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreAddFolder:
                        {
                            OnPreAddFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreCopy:
                        {
                            OnPreCopy(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreCopyFolder:
                        {
                            OnPreCopyFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreDelete:
                        {
                            OnPreDelete(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreDeleteFolder:
                        {
                            OnPreDeleteFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreGet:
                        {
                            OnPreGet(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreLabel:
                        {
                            OnPreLabel(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreLabelAddItem:
                        {
                            OnPreLabelAddItem(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreLabelDelete:
                        {
                            OnPreLabelDelete(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreLabelModify:
                        {
                            OnPreLabelModify(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreLock:
                        {
                            OnPreLock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreMove:
                        {
                            OnPreMove(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreMoveFolder:
                        {
                            OnPreMoveFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreRename:
                        {
                            OnPreRename(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreRenameFolder:
                        {
                            OnPreRenameFolder(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreShare:
                        {
                            OnPreShare(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreState:
                        {
                            OnPreState(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreUndoLock:
                        {
                            OnPreUndoLock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_PreUnlock:
                        {
                            OnPreUnlock(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_SerialNo:
                        {
                            OnSerialNo(ref poCmd, ref ppoData);
                            break;
                        }
                    // TaskDetails maps to OnTaskDetail, which only logs.
                    case EdmCmdType.EdmCmd_TaskDetails:
                        {
                            OnTaskDetail(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_TaskLaunch:
                        {
                            OnTaskLaunch(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_TaskLaunchButton:
                        {
                            OnTaskLaunchButton(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_TaskRun:
                        {
                            OnTaskRun(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_TaskSetup:
                        {
                            OnTaskSetup(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_TaskSetupButton:
                        {
                            OnTaskSetupButton(ref poCmd, ref ppoData);
                            break;
                        }
                    case EdmCmdType.EdmCmd_UninstallAddIn:
                        {
                            OnUninstallAddin(ref poCmd, ref ppoData);
                            break;
                        }
                }// switch (poCmd.meCmdType
            }



            catch (System.Exception ex)
            {
                m_Log.log(1, ex);
                // By this point any script ErrorMessage has already set mbCancel on poCmd. Because
                // poCmd is passed by ref through every handler, the flag reaches the host's
                // command.
                CPDMPAddinUtilities.Errorhandler(ex,m_Vault, m_pUtilities, poCmd.mlParentWnd);
            }
            finally
            {
                // Runs even after an error, so every logStart at level 1 has a matching logEnd.
                m_Log.logEnd(1);
            }



        }
        #endregion
        #region Task Functions

        /// <summary>
        /// The event handlers here share one pattern: log at level 2, pass their own method name to
        /// executeAddinFunction and rethrow errors so OnCmd reports them. The name comes from
        /// reflection, so renaming this method changes the MethodName scripts receive, here
        /// "OnUninstallAddin".
        /// </summary>
        private void OnUninstallAddin(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }




        }



        /// <summary>
        /// Runs when a task setup dialog button is pressed, and only "OK" in mbsComment triggers
        /// saving. It reads the choice from m_SetupPage, which an earlier OnTaskSetup on this
        /// instance must have created. It then copies the matching task entry into the task
        /// properties so that OnTaskRun can later find it by CmdID.
        /// </summary>
        private void OnTaskSetupButton(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

                if (poCmd.mbsComment == "OK")
                {
                    // For this command type, mpoExtra carries the task's properties.
                    IEdmTaskProperties pTaskProperties = (IEdmTaskProperties)poCmd.mpoExtra;


                    // The selected item is identified by its display string and matched against
                    // the MenuString of the task entries.
                    CPDMPMenu p = m_pTaskMenuCollection.getMenuItem("MenuString", m_SetupPage.getMenuItem());
                    pTaskProperties.SetValEx(m_MethodAttributName, p.Callback);
                    pTaskProperties.SetValEx(m_ScriptengineAttributName, p.ScriptEngine);
                    pTaskProperties.SetValEx(m_MenuItemAttributName, p.MenuString);
                    // CmdID is stored as an integer. OnTaskRun reads it back with an int cast and
                    // looks it up by its string form.
                    pTaskProperties.SetValEx(m_CmdIDAttributName, p.CmdID);
                    // The target format comes from the page, not from the menu entry, so each task
                    // keeps its own format.
                    pTaskProperties.SetValEx(m_TargetFormatAttributName, m_SetupPage.getTargetFormat());

                    m_Log.log(2, "Methode = " + p.Callback + ", Scriptengine = " + p.ScriptEngine +
                        ", CmdID = " + Convert.ToString(p.CmdID) + ", TargetFormat = " + m_SetupPage.getTargetFormat());

                    // check the entries
                    if (
                        (string.IsNullOrEmpty((string)pTaskProperties.GetValEx(m_MethodAttributName)) == true) ||
                        (string.IsNullOrEmpty((string)pTaskProperties.GetValEx(m_ScriptengineAttributName)) == true) ||
                        (string.IsNullOrEmpty((string)pTaskProperties.GetValEx(m_MenuItemAttributName)) == true) ||
                        ((int)pTaskProperties.GetValEx(m_CmdIDAttributName) < 1) ||
                        (string.IsNullOrEmpty((string)pTaskProperties.GetValEx(m_TargetFormatAttributName)) == true)
                        )
                    {
                        // The check reads the values back from the properties rather than from p,
                        // so it tests what was actually stored. Any empty string, or a CmdID below
                        // 1 such as 0, clears the task's menu commands before the error is raised.
                        pTaskProperties.SetMenuCmds(null);

                        // Caught further down in this method, so the message goes to Errorhandler
                        // with the parent window instead of propagating to OnCmd.
                        throw new Exception(m_pUtilities.GetMessage("PDMP0048"));
                    }
                    else
                    {
                        m_Log.log(2, "task is valid");
                        // A single menu command per task, built from the same entry that was just
                        // stored.
                        EdmTaskMenuCmd[] menuCmd = new EdmTaskMenuCmd[1];
                        menuCmd[0].mbsMenuString = p.MenuString;
                        menuCmd[0].mlCmdID = p.CmdID;
                        menuCmd[0].mlEdmMenuFlags = p.PDMPMenuFlags;

                        pTaskProperties.SetMenuCmds(menuCmd);

                    }
                } // if (poCmd.mbsComment == "OK")


            }// try

            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                CPDMPAddinUtilities.Errorhandler(ex,m_Vault, m_pUtilities, poCmd.mlParentWnd);

            }
            finally
            {
                m_Log.logEnd(2);
            }
        }// Function OnTaskSetupButton

        /// <summary>
        /// Creates a new page on each call, stores it in m_SetupPage for OnTaskSetupButton, fills
        /// it with all task entries and the values saved under the MenuItem and TargetFormat keys,
        /// and hands it to the host as the only setup page. On failure, a page with handle 0 and no
        /// implementation is handed over instead, so the host receives a page array either way.
        /// </summary>
        private void OnTaskSetup(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            IEdmTaskProperties pTaskProperties = (IEdmTaskProperties)poCmd.mpoExtra;
            // Allocated before the try so that the catch can still hand over a fallback page.
            EdmTaskSetupPage[] pages = new EdmTaskSetupPage[1];
            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

                pTaskProperties.TaskFlags = 30; // == 4+ 8 + 16

                m_SetupPage = new CPDMPTaskSetupPage(m_pUtilities);
                m_SetupPage.CreateControl();

                // menu
                string sActualMenuItem = (string)pTaskProperties.GetValEx(m_MenuItemAttributName);

                string sActualTargetFormat = (string)pTaskProperties.GetValEx(m_TargetFormatAttributName);



                m_Log.log(2, "ActualMenuItem = " + sActualMenuItem);

                // The saved menu item and target format preselect the page's choices, and the
                // whole task collection provides the options.
                m_SetupPage.fillData(m_pTaskMenuCollection, sActualMenuItem, sActualTargetFormat);

                // Fill in the page array and give it to the task:
                pages[0] = new EdmTaskSetupPage();
                pages[0].mbsPageName = "Converter Configuration";
                // The page window handle is narrowed to a 32-bit integer, as the field's type
                // requires.
                pages[0].mlPageHwnd = m_SetupPage.Handle.ToInt32();
                pages[0].mpoPageImpl = m_SetupPage;
                pTaskProperties.SetSetupPages(pages);
            }
            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                CPDMPAddinUtilities.Errorhandler(ex,m_Vault, m_pUtilities, poCmd.mlParentWnd);

                pages[0] = new EdmTaskSetupPage();
                pages[0].mbsPageName = "Converter Configuration";
                pages[0].mlPageHwnd = 0;
                pages[0].mpoPageImpl = null;

                // The fallback page is still registered after the error has been reported.
                pTaskProperties.SetSetupPages(pages);
            }// cath
            finally
            {
                m_Log.logEnd(2);
            }

        }// Function OnTaskSetup

        /// <summary>
        /// Executes a task. It marks the task running, finds the task entry by the CmdID saved at
        /// setup, and asks IsCadStartNecessary whether to start CAD, skip, or run directly. It then
        /// runs the entry's engine and callback with the saved target format. The task is marked
        /// DoneOK even when no entry matches the CmdID, while any exception goes to the task form
        /// of Errorhandler together with the task items.
        /// </summary>
        private void OnTaskRun(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            IEdmTaskInstance pTaskInstance = (IEdmTaskInstance)poCmd.mpoExtra;
            // Collected before the try so that both the success status and the error path can pass
            // the same items.
            Array pData = m_AddinUtilities.getTaskItems(ppoData);

            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

                IEdmVault11 v = (IEdmVault11)poCmd.mpoVault;
                pTaskInstance.SetStatus(EdmTaskStatus.EdmTaskStat_Running, 0, null, Type.Missing, null);

                int iCmdID = (int)pTaskInstance.GetValEx(m_CmdIDAttributName);
                string aTargetformat = (string)pTaskInstance.GetValEx(m_TargetFormatAttributName);
                // The lookup uses the string form, so a stored CmdID of 1005 is looked up as
                // "1005".
                CPDMPMenu pMenu = m_pTaskMenuCollection.getMenuItem("CmdID", Convert.ToString(iCmdID));
                if (pMenu != null)
                {
                    string sScriptengine = pMenu.ScriptEngine;
                    string sMethod = pMenu.Callback;

                    ExecutionState e = this.m_AddinUtilities.IsCadStartNecessary(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);
                    // StartCadAndRun starts CAD and then runs, NotApplicable skips the script
                    // entirely, and any other state runs without starting CAD.
                    if (e == ExecutionState.StartCadAndRun)
                    {
                        this.m_AddinUtilities.startCadForAddinFunctionExecution(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);
                    }

                    if (e != ExecutionState.NotApplicable)
                    {
                        m_Log.log(2, "task is running with '" + sScriptengine + "' and '" + sMethod + "'");
                        m_Log.log(2, "aMethodName = " + sMethod);
                        m_Log.log(2, "aTargetformat = " + aTargetformat);
                        m_Log.log(2, "aScriptengine = " + sScriptengine);

                        // Unlike menu calls, the entry's callback is passed as the method name
                        // itself, MethodName is left empty, and TargetFormat is added as a third
                        // input field.
                        this.RunMacro(sScriptengine, sMethod, "", aTargetformat, ref poCmd, ref ppoData);


                    }

                }// if (pMenu != null)

                // Also reached when no entry matched or the state was NotApplicable, so those
                // cases finish as successful.
                pTaskInstance.SetStatus(EdmTaskStatus.EdmTaskStat_DoneOK, 0, "", pData, "ready");
            }// try 

            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                // Uses the Errorhandler form that takes the task instance and its items instead of
                // a vault and window handle.
                CPDMPAddinUtilities.Errorhandler(pTaskInstance, ex, pData);
            }
            finally
            {
                m_Log.logEnd(2);
            }


        }// Funktion OnTaskRun

        /// <summary>
        /// Only logs entry and exit. mpoExtra is cast before the try so that the catch can hand the
        /// instance to Errorhandler.
        /// </summary>
        private void OnTaskLaunchButton(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            IEdmTaskInstance pTaskInstance = (IEdmTaskInstance)poCmd.mpoExtra;
            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

            } // try
            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                CPDMPAddinUtilities.Errorhandler(pTaskInstance, ex, null);
            }// catch
            finally
            {
                m_Log.logEnd(2);
            }// finally



        }// Funktion OnTaskLaunchButton

        /// <summary>
        /// Same shape as OnTaskLaunchButton: the launch command is logged and otherwise left
        /// unchanged.
        /// </summary>
        private void OnTaskLaunch(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            IEdmTaskInstance pTaskInstance = (IEdmTaskInstance)poCmd.mpoExtra;
            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

            }// try
            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                CPDMPAddinUtilities.Errorhandler(pTaskInstance, ex, null);
            }// catch
            finally
            {
                m_Log.logEnd(2);
            }// finally

        }// Funktion OnTaskLaunch

        /// <summary>
        /// Handles EdmCmd_TaskDetails by logging only. No task property or status is changed.
        /// </summary>
        private void OnTaskDetail(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            IEdmTaskInstance pTaskInstance = (IEdmTaskInstance)poCmd.mpoExtra;

            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

            }// try
            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                CPDMPAddinUtilities.Errorhandler(pTaskInstance, ex, null);
            }// catch
            finally
            {
                m_Log.logEnd(2);
            }// finally

        }// Funktion OnTaskDetail


        #endregion
        #region Pre/Post Fuctions

        /// <summary>
        /// Scripts receive "OnSerialNo" as MethodName together with the command data table. Like
        /// every handler below, it relies on executeAddinFunction for the CAD decision.
        /// </summary>
        private void OnSerialNo(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } //OnSerialNo
        /// <summary>
        /// Scripts receive "OnPreUnlock" as MethodName. An ErrorMessage they return sets the cancel
        /// flag on this command before the exception reaches OnCmd.
        /// </summary>
        private void OnPreUnlock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } //OnPreUnlock

        /// <summary>
        /// Forwards EdmCmd_PreUndoLock under the name "OnPreUndoLock". The catch only rethrows, so
        /// the error is logged in executeAddinFunction and reported in OnCmd, not here.
        /// </summary>
        private void OnPreUndoLock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreUndoLock

        /// <summary>
        /// Forwards the pre state change command as "OnPreState". Each engine ProgID runs in turn,
        /// and the first failing script stops the rest.
        /// </summary>
        private void OnPreState(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreState

        /// <summary>
        /// Forwards EdmCmd_PreShare as "OnPreShare". The finally block closes the level 2 log entry
        /// even when a script fails.
        /// </summary>
        private void OnPreShare(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } //OnPreShare

        /// <summary>
        /// Folder rename before it happens, passed to the scripts as "OnPreRenameFolder".
        /// </summary>
        private void OnPreRenameFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreRenameFolder

        /// <summary>
        /// File rename before it happens, passed as "OnPreRename". A script ErrorMessage sets
        /// mbCancel on the shared poCmd.
        /// </summary>
        private void OnPreRename(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } //OnPreRename

        /// <summary>
        /// Passes "OnPreMoveFolder". Whether CAD is started first is decided per command by
        /// IsCadStartNecessary in executeAddinFunction.
        /// </summary>
        private void OnPreMoveFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } //OnPreMoveFolder

        /// <summary>
        /// Passes "OnPreMove" to each engine ProgID, with the default method name as the entry
        /// method.
        /// </summary>
        private void OnPreMove(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // OnPreMove

        /// <summary>
        /// Passes "OnPreLock". The name is taken from reflection at run time, so it always equals
        /// this method's name.
        /// </summary>
        private void OnPreLock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {



            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreLock

        /// <summary>
        /// Passes "OnPreLabelModify". The matching OnCmd case reaches it when the host delivers
        /// this command type.
        /// </summary>
        private void OnPreLabelModify(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // OnPreLabelModify

        /// <summary>
        /// Passes "OnPreLabelDelete", following the same forward-and-rethrow pattern.
        /// </summary>
        private void OnPreLabelDelete(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreLabelDelete

        /// <summary>
        /// Passes "OnPreLabelAddItem" to the scripts along with the command data table.
        /// </summary>
        private void OnPreLabelAddItem(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // OnPreLabelAddItem

        /// <summary>
        /// Passes "OnPreLabel". An error from any engine ends the loop over ProgIDs and reaches
        /// OnCmd.
        /// </summary>
        private void OnPreLabel(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // OnPreLabel

        /// <summary>
        /// Passes "OnPreGet". The command data array reaches the scripts only through the table
        /// built in the core RunMacro.
        /// </summary>
        private void OnPreGet(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreGet

        /// <summary>
        /// Passes "OnPreDeleteFolder". A returned ErrorMessage sets the command's cancel flag
        /// before it is reported.
        /// </summary>
        private void OnPreDeleteFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreDeleteFolder

        /// <summary>
        /// Passes "OnPreDelete". A returned ErrorMessage sets the command's cancel flag before it
        /// is reported.
        /// </summary>
        private void OnPreDelete(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // OnPreDelete

        /// <summary>
        /// Passes "OnPreCopyFolder" to each engine ProgID in list order.
        /// </summary>
        private void OnPreCopyFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }

        } // OnPreCopyFolder

        /// <summary>
        /// Passes "OnPreCopy" to each engine ProgID in list order.
        /// </summary>
        private void OnPreCopy(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // OnPreCopy

        /// <summary>
        /// Passes "OnPreAddFolder". Log levels 2 to 4 nest below OnCmd's level 1 for this call.
        /// </summary>
        private void OnPreAddFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPreAddFolder

        /// <summary>
        /// Passes "OnPostUnlock". For post events a script error is still turned into mbCancel and
        /// an error report through the same path.
        /// </summary>
        private void OnPostUnlock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function PostUnlock

        /// <summary>
        /// Passes "OnPostUndoLock" and rethrows any failure unchanged.
        /// </summary>
        private void OnPostUndoLock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnPostUndoLock

        /// <summary>
        /// Passes "OnPostState" after the state change command, using the same per-ProgID loop.
        /// </summary>
        private void OnPostState(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostState

        /// <summary>
        /// Passes "OnPostShare". The Vault input field comes from the name stored by GetAddInInfo.
        /// </summary>
        private void OnPostShare(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostShare

        /// <summary>
        /// Passes "OnPostRenameFolder" to the scripts.
        /// </summary>
        private void OnPostRenameFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostRenameFolder

        /// <summary>
        /// Passes "OnPostRename" to the scripts.
        /// </summary>
        private void OnPostRename(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // function OnPostRename

        /// <summary>
        /// Passes "OnPostMoveFolder". The CAD start decision is made again for each command.
        /// </summary>
        private void OnPostMoveFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostMoveFolder

        /// <summary>
        /// Passes "OnPostMove". The CAD start decision is made again for each command.
        /// </summary>
        private void OnPostMove(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnPostMove

        /// <summary>
        /// Passes "OnPostLock". Its error flow matches OnPreLock, ending in OnCmd's catch.
        /// </summary>
        private void OnPostLock(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostLock

        /// <summary>
        /// Passes "OnPostLabelModify" through executeAddinFunction.
        /// </summary>
        private void OnPostLabelModify(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Funktion OnPostLabelModify

        /// <summary>
        /// Passes "OnPostLabelDelete" through executeAddinFunction.
        /// </summary>
        private void OnPostLabelDelete(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Funktion OnPostLabelDelete

        /// <summary>
        /// Passes "OnPostLabelAddItem". The rename-safe name comes from reflection like the others.
        /// </summary>
        private void OnPostLabelAddItem(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }
            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }

        /// <summary>
        /// Passes "OnPostLabel" to every engine ProgID.
        /// </summary>
        private void OnPostLabel(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnPostLabel

        /// <summary>
        /// Passes "OnPostGet". The command data table carries the affected items to the scripts.
        /// </summary>
        private void OnPostGet(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // OnPostGet

        /// <summary>
        /// Passes "OnPostDeleteFolder".
        /// </summary>
        private void OnPostDeleteFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // OnPostDeleteFolder

        /// <summary>
        /// Passes "OnPostDelete".
        /// </summary>
        private void OnPostDelete(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // OnPostDelete

        /// <summary>
        /// Passes "OnPostCopyFolder".
        /// </summary>
        private void OnPostCopyFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostCopyFolder

        /// <summary>
        /// Passes "OnPostCopy".
        /// </summary>
        private void OnPostCopy(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnPostCopy

        /// <summary>
        /// Passes "OnPostAddFolder".
        /// </summary>
        private void OnPostAddFolder(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnPostAddFolder

        /// <summary>
        /// Passes "OnPreAdd". A script ErrorMessage sets mbCancel on this add command before OnCmd
        /// reports it.
        /// </summary>
        private void OnPreAdd(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } //Function OnPreAdd

        /// <summary>
        /// Passes "OnPostAdd" after the add command, with the same loop and error flow.
        /// </summary>
        private void OnPostAdd(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Function OnPostAdd

        /// <summary>
        /// Passes "OnInstallAddin" to the scripts when the host delivers the install command.
        /// </summary>
        private void OnInstallAddin(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        }// Function OnInstallAddIn

        #endregion
        #region Card Functions

        //Is a query of card variables
        private void OnCardListSrc(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            // Card list source query, passed to the scripts as "OnCardListSrc". Any list data the
            // scripts produce travels through their own parameter lists, not through this method.
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }


        } // Funktion OnCardListSrc

        // Is called when the input of a variable is changed
        private void OnCardInput(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            // Card input change, passed as "OnCardInput". A script ErrorMessage sets mbCancel on
            // the command.
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Funktion OnCardInput

        // Is called when a button is pressed
        private void OnCardButton(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            // Card button press, passed as "OnCardButton" like the other card events.
            MethodBase m = MethodInfo.GetCurrentMethod();
            try
            {
                m_Log.logStart(m, 2);
                this.executeAddinFunction(m.Name, ref poCmd, ref ppoData);

            }


            catch (Exception)
            {

                throw;
            }
            finally
            {
                m_Log.logEnd(2);

            }
        } // Funktion OnCardButton

        #endregion
        #region Menu Functions

        //Menu functions
        //Is called when a menu command is selected.
        private void OnMenu(ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {

            // Compares the command ID with every registered menu entry. Each matching entry is
            // handled, so duplicate CmdIDs run more than once.
            MethodBase m = null;


            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);

                if (m_pMenuCollection != null)
                {
                    foreach (CPDMPMenu p in m_pMenuCollection.List)
                    {


                        // An entry whose callback is manageDictionaries and whose flags are
                        // exactly 512 opens the dictionary dialog instead of running a script. A
                        // matching ID with any other callback or flags takes the script path.
                        if (poCmd.mlCmdID == p.CmdID && p.Callback == "manageDictionaries" && p.PDMPMenuFlags == 512)
                        {
                            m_Log.log(3, "the dictionary admin ui are started");
                            CPDMPTransactionUI pTransactionUI = new CPDMPTransactionUI(this.m_Log, (IEdmVault5)poCmd.mpoVault);
                            // ShowDialog blocks this command until the dialog is closed.
                            pTransactionUI.ShowDialog();
                        }
                        else if (poCmd.mlCmdID == p.CmdID)
                        {
                            ExecutionState e = this.m_AddinUtilities.IsCadStartNecessary(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);
                            // StartCadAndRun starts CAD first, NotApplicable skips the script, and
                            // any other state runs it directly.
                            if (e == ExecutionState.StartCadAndRun)
                            {
                                this.m_AddinUtilities.startCadForAddinFunctionExecution(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);
                            }

                            if (e != ExecutionState.NotApplicable)
                            {
                                string p1 = p.Callback;
                                string s = p.ScriptEngine;
                                // Menu scripts get the default method name, with the entry's
                                // callback sent as MethodName and no TargetFormat field.
                                this.RunMacro(s, this.m_DefaultMethodname, p1, ref poCmd, ref ppoData);
                            }
                        } // if Id == CmdID


                    } // foreach
                } // if (m_pMenuCollection != null)


                //-------------
            }


            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                // Rethrown so that OnCmd logs it at level 1 and reports it with the parent window.
                throw;
            }
            finally
            {
                m_Log.logEnd(2);
            }

        } // Function OnMenu
        #endregion

        #region Functions XPLM
        /// <summary>
        /// Common path for event handlers. It asks IsCadStartNecessary, starts CAD on
        /// StartCadAndRun, skips the scripts on NotApplicable, and otherwise calls RunMacro with
        /// the handler's name, which runs once per engine ProgID. Exceptions are logged at level 3
        /// and rethrown to the handler and then to OnCmd.
        /// </summary>
        private void executeAddinFunction(string methodName, ref EdmCmd poCmd, ref EdmCmdData[] ppoData)
        {
            MethodBase m = null;
            try
            {
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 3);

                ExecutionState e = this.m_AddinUtilities.IsCadStartNecessary(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);

                if (e == ExecutionState.StartCadAndRun)
                {
                    this.m_AddinUtilities.startCadForAddinFunctionExecution(this.m_pUtilities, m_Log, ref poCmd, ref ppoData);
                }
                if (e != ExecutionState.NotApplicable)
                {
                    this.m_Log.log(4, "executeAddinFunction: Call the addin function " + methodName);
                    this.RunMacro(methodName, ref poCmd, ref ppoData);
                    this.m_Log.log(4, "executeAddinFunction: " + methodName + " addin function finished");
                }
            }
            catch (Exception ex)
            {

                m_Log.log(3, ex);
                throw;
            }
            finally
            {
                m_Log.logEnd(3);
            }






        }



        /// <summary>
        /// Runs one event on each ProgID in order, using the default method name with methodName as
        /// the MethodName field. The first script that fails stops the loop, so later engines do
        /// not run for that event.
        /// </summary>
        private void RunMacro(string methodName, ref EdmCmd poCmd, ref EdmCmdData[] pData)
        {

            try
            {
                foreach (string s in m_pProgIDs)
                {
                    RunMacro(s, this.m_DefaultMethodname, methodName, ref poCmd, ref pData);
                }

            }
            catch (Exception)
            {
                throw;
            }





        } // RunMacro


        /// <summary>
        /// Builds the task form of the inputs (Vault, MethodName and TargetFormat fields, in that
        /// order) and delegates to the core overload.
        /// </summary>
        private void RunMacro(string scriptEngine, string methodName, string internalMethod, string targetFormat, ref EdmCmd poCmd, ref EdmCmdData[] pData)
        {
            try
            {
                //-------
                // create the input arguments
                IParameterList pInput = new CParameterListClass();
                pInput.FieldCollection.AddField("Vault", m_Vaultname);
                pInput.FieldCollection.AddField("MethodName", internalMethod);

                pInput.FieldCollection.AddField("TargetFormat", targetFormat);

                this.RunMacro(scriptEngine, methodName, internalMethod, pInput, ref poCmd, ref pData);



            }
            catch (System.Exception)
            {
                throw;
            }





        } // RunMacro

        /// <summary>
        /// Builds the two-field input list of Vault and MethodName used by menu and event calls,
        /// then delegates to the core overload.
        /// </summary>
        private void RunMacro(string scriptEngine, string methodName, string internalMethod, ref EdmCmd poCmd, ref EdmCmdData[] pData)
        {
            try
            {
                //-------
                // create the input arguments
                IParameterList pInput = new CParameterListClass();
                pInput.FieldCollection.AddField("Vault", m_Vaultname);
                pInput.FieldCollection.AddField("MethodName", internalMethod);

                this.RunMacro(scriptEngine, methodName, internalMethod, pInput, ref poCmd, ref pData);



            }
            catch (System.Exception)
            {
                throw;
            }





        } // RunMacro


        /// <summary>
        /// Core script call. It attaches the command data table to the inputs, chooses the external
        /// global service or the local utilities based on the RunMacro property, then checks the
        /// output list for ErrorMessage. Nothing runs when pInput is null. A non-empty ErrorMessage
        /// sets poCmd.mbCancel to 1 and becomes the exception text, which travels back to OnCmd or
        /// to the task error handler.
        /// </summary>
        private void RunMacro(string scriptEngine, string methodName, string internalMethod, IParameterList pInput, ref EdmCmd poCmd, ref EdmCmdData[] pData)
        {
            MethodBase m = null;

            try
            {

                // log
                m = MethodInfo.GetCurrentMethod();
                m_Log.logStart(m, 2);
                m_Log.log(2, "CmdType = " + poCmd.meCmdType.ToString());



                // pass command data to the script too
                IParameterList pCommandData = new CParameterListClass();


                // The table is built from the command and its data array. When it is null the
                // script still runs, only without a command data table.
                ITable pEdmCmdDataCollection = this.m_AddinUtilities.GetEdmCmdDataCollection(poCmd, pData);



                // Now call the script

                if (pInput != null)
                {

                    if (pEdmCmdDataCollection != null)
                    {
                        // Added to the list the caller just created, so each call carries its own
                        // table alongside the Vault and MethodName fields.
                        pInput.TableCollection.Add(pEdmCmdDataCollection);
                    }



                    m_Log.log(2, "RunMacro are called with '" + scriptEngine + "' and '" + methodName + "'");
                    m_Log.log(2, "PARAMETERLIST");
                    m_Log.log(2, pInput);

                    if (m_pUtilities == null)
                    {
                        // Created here when no utilities object exists yet, for example when the
                        // constructor skipped Init.
                        m_pUtilities = new CXPlmUtilitiesClass();
                    }


                    string sProp = m_pUtilities.GetProperty("RunMacro");

                    // The value is upper-cased, so extern, Extern and EXTERN all select the global
                    // service. Any other or missing value uses the local utilities.
                    if ((!string.IsNullOrEmpty(sProp)) && (sProp.ToUpper() == "EXTERN"))
                    {
                        m_Log.log(2, "Use GlobalService for RunMacro call");
                        try
                        {
                            // type des com objekts
                            Type typ = typeof(CGlobalServiceClass); // the class of ProgId "XPlmComService.CGlobalService"
                            m_Log.log(2, "Com Object Type = " + typ.ToString());


                            // A new instance is created for every call from the interop class and
                            // invoked by member name through reflection.
                            object pCOM = Activator.CreateInstance(typ);
                            if (pCOM == null)
                            {
                                m_Log.log(2, "Create Instance of GlobalService returned null");
                            }
                            else
                            {
                                m_Log.log(2, "Create Instance of GlobalService returned an object.");
                            }


                            // Both paths pass the same four arguments in the same order, and
                            // pCommandData is read afterwards as the script's output.
                            typ.InvokeMember("RunMacro", System.Reflection.BindingFlags.InvokeMethod, null, pCOM, new object[] { scriptEngine, methodName, pInput, pCommandData }); //internal Parameterlistenmanipulation pCommandData (Addintable) need by runtimemacro
                            pCOM = null;
                        }


                        catch (Exception ex)
                        {
                            m_Log.log(2, "Exception when using GlobalService");
                            m_Log.log(2, ex.ToString());
                            // Rethrown after logging, so a failure of the global service reaches
                            // the caller like any script failure.
                            throw;

                        }
                    }
                    else
                    {
                        m_Log.log(2, "Use XPLM utilities for RunMacro call");

                        // Local path that calls the utilities object directly, with the same
                        // engine, method, inputs and output list.
                        m_pUtilities.RunMacro(scriptEngine, methodName, pInput, pCommandData); //internal Parameterlistenmanipulation pCommandData (Addintable) need by runtimemacro
                    }



                    if (pCommandData != null)
                    {

                        m_Log.log(2, "OUTPUT");
                        m_Log.log(2, pCommandData);
                        // ErrorMessage is the only output field inspected; the other output fields
                        // are only logged.
                        string sError = pCommandData.FieldCollection.getItemByName2("ErrorMessage");

                        if (!string.IsNullOrEmpty(sError))
                        {
                            // Set before throwing, and poCmd is passed by ref all the way up, so
                            // the host's command carries the cancel flag even though the error is
                            // also reported.
                            poCmd.mbCancel = 1;
                            throw new Exception(sError);
                        }
                    }
                }




                //-------
            }


            catch (System.Exception ex)
            {
                m_Log.log(2, ex);
                // Logged at level 2 and rethrown, so each caller up the chain can add its own
                // logging before OnCmd reports the error.
                throw;
            }
            finally
            {
                m_Log.logEnd(2);
            }


        } // RunMacro
        #endregion

        #endregion
    }
}
