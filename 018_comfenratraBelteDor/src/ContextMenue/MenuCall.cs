/*
 * Turns context menu definitions into menu item collections and, when an item is clicked, runs its
 * configured callbacks against a document whose children are the selected tree documents. A click
 * goes through an optional confirmation, a pre-action user exit, the main callback and a
 * post-action user exit. RunCallback dispatches each of these by a destination keyword to a CAD
 * adapter, the single PLM connector, a script engine, the workspace, the core, a custom object,
 * the parent tree view, its presenter or the file utilities. Between steps, children whose
 * RETURN_GPLM structure holds an error are dropped, and after the main callback the twins of
 * affected nodes are marked as modified. The parent tree is then notified and refreshed with the
 * names of the methods that ran, while the MetaData methods build a root document from
 * configuration and make one GetMetaData call on the PLM connector, wrapped by optional
 * script-engine exits.
 */
using com.fenratra.BelteDor.Tools;
using com.fenratra.BelteDor.TreeListView;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.BelteDor.Workspace;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.ContextMenue
{
    /// <summary>
    /// Holds the menus and callback dependencies for one invoking control; ExcecuteClick and the
    /// MetaData methods rely on the core, parent control and configuration given to the
    /// constructor.
    /// </summary>
    public class MenuCall
    {
        /// <summary>
        /// Configuration whose options structure supplies the parent modification levels read in
        /// ParentModifikation.
        /// </summary>
        private IParameterList config;

        #region Public
        /// <summary>
        /// Target object for the CUSTOM and CUSTOMDIALOG destinations; it stays null until a caller
        /// sets it, and CUSTOMDIALOG then fails with a warning.
        /// </summary>
        public object CustomObject { get; set; }

        /// <summary>
        /// Built menus keyed by the Name of the table they came from; a name is stored once and
        /// later definitions with the same name are ignored.
        /// </summary>
        public Dictionary<string, ObservableCollection<FenraTraContextMenuItem>> ContextMenus { get; set; }

        #endregion

        #region Private

        /// <summary>
        /// Supplies the log, splash screen, CAD adapters, PLM connectors, script engine runner and
        /// name constants used by every callback path.
        /// </summary>
        private Core DCore { get; set; }

        /// <summary>
        /// Control that owns the menus; its GetControl result is cast to FrameworkElement when
        /// building menus and to FenraTraUITreeListView for the click notification, the
        /// modification marking, PARENT_TREELISTVIEW and the modified-document queries.
        /// </summary>
        private IContextMenuSupport ParentControl { get; set; }

        /// <summary>
        /// Callback dependency lists read from each added definition, keyed as MenuCallHelper
        /// returns them; the first list stored for a key is kept.
        /// </summary>
        public Dictionary<string, List<string>> MenuItemCallbackDependencies { get; set; }

        /// <summary>
        /// Tag passed to MenuCallHelper.BuildGenericInputDocument when the MetaData methods build
        /// their root document.
        /// </summary>
        private string InvokerTag { get; set; }

        public Dictionary<string, List<int>> MenuItemPostActionDependencies { get; set; }


        #endregion



        /// <summary>
        /// construcor
        /// </summary>
        /// <param name="dCore"></param>
        /// <param name="parentControl"></param>
        /// <param name="invokerTag"></param>
        public MenuCall(Core dCore, IContextMenuSupport parentControl, string invokerTag, IParameterList config)
        {
            this.ParentControl = parentControl;
            this.DCore = dCore;
            this.CustomObject = null;
            this.InvokerTag = invokerTag;
            this.config = config;

            // Both dictionaries start empty, so AddContextMenu can add to them without null
            // checks.
            this.ContextMenus = new Dictionary<string, ObservableCollection<FenraTraContextMenuItem>>();

            this.MenuItemCallbackDependencies = new Dictionary<string, List<string>>(); // all necessary from one context menue definition
        }


        /// <summary>
        /// add a context menu to this call
        /// repeated call with the same contextMenuDefinitionName not effect
        /// </summary>
        /// <param name="contextMenuDefinition"></param>
        /// <param name="KeyboardHandler"></param>
        public void AddContextMenu(ITable contextMenuDefinition, ExecutedRoutedEventHandler KeyboardHandler)
        {
            // A null definition is ignored, and so is a definition for which BuildContextMenu
            // returns null.
            if (contextMenuDefinition != null)
            {
                // The menu is built before the name check, so a repeated name still builds a menu
                // that is then discarded.
                ObservableCollection<FenraTraContextMenuItem> contextMenu = MenuCallHelper.BuildContextMenu(contextMenuDefinition, (FrameworkElement)this.ParentControl.GetControl(), KeyboardHandler);

                if (contextMenu != null)
                    if (!ContextMenus.ContainsKey(contextMenuDefinition.Name))
                    {
                        ContextMenus.Add(contextMenuDefinition.Name, contextMenu);

                        // Dependencies are merged only when the menu itself was new, and a key
                        // already present keeps its earlier list.
                        foreach (var item in MenuCallHelper.ReadMenuItemCallbackDependencies(contextMenuDefinition))
                            if (!MenuItemCallbackDependencies.ContainsKey(item.Key))
                                MenuItemCallbackDependencies.Add(item.Key, item.Value);
                    }
            }
        }


        /// <summary>
        /// context menu item click event handler
        /// </summary>
        /// <param name="item"></param>
        /// <param name="pInput"></param>
        public async void ExcecuteClick(FenraTraContextMenuItem item, IXPlmDocument pInput)
        {
            // Output document shared by every callback of this click and finally handed to
            // Refresh; it starts with an empty parameter list and no children.
            IXPlmDocument pOutput = new CXPlmDocumentClass() { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
            // Collects, in order, the method names that actually ran, for ParentControl.Refresh; a
            // failing step returns before Refresh, so nothing is refreshed then.
            List<string> MethodDependencies = new List<string>();

            // Without a destination the main callback could not be dispatched, so the click stops
            // before any user exit runs.
            if (string.IsNullOrWhiteSpace(item.InvokeDestination))
            {
                DCore.Log?.WriteWarning("Action canceled. Invalid ContextMenu-Definition in Dialogs.XML - Callback Attribute 'Destination' must match 'CAD', 'PLM', 'WORKSPACE', 'SCRIPTENGINE' , 'CUSTOM', 'CUSTOMDIALOG', 'FILE' or 'SAVEPREVIEW'.");
                return;
            }


            // TREE-List' activation down below the branch
            if (!string.IsNullOrWhiteSpace(item.CallbackType) && item.CallbackType.ToUpper() == "BRANCH")
                foreach (IXPlmDocument d in pInput.Children)
                    MenuCallHelper.GrubChildDocs(pInput, d);

            // Every later step is inside this try, so an exception from the confirmation, a
            // callback, the notification or the refresh is logged instead of leaving the async
            // void method.
            try
            {

                // The dialog result is read from its IsOK key; cancelling ends the click before
                // the cleanup and before any callback runs.
                if (item.HasOKCancelDialog && !(FenraTraMessageBox.Show(item.OKCancelDialogResource, "Attention", true, null, FenraTraMessageBox.PictureArt.Info)["IsOK"]))
                    return;

                // delete old info structure
                foreach (IXPlmDocument d in pInput.Children)
                    if (d.ParameterList.getStructure("RETURN_GPLM") != null)
                        d.ParameterList.StructureCollection.RemoveByName("RETURN_GPLM");


                // Return structures from earlier runs were removed just above, so the filter after
                // this step sees only errors set by the pre-action, which may also veto the whole
                // click by returning false.
                if (!string.IsNullOrWhiteSpace(item.PreActionUserExit))
                {
                    bool isSuccess = await this.RunCallback(item.PreActionUserExit, item.PreActionUserExitDestination, item, pInput, pOutput, true);

                    if (!isSuccess)
                        return;

                    // For an exit written as Engine@Method only the method part is recorded; for
                    // example 'Scripts@Check' adds 'Check'.
                    if (item.PreActionUserExit.Contains('@'))
                        MethodDependencies.Add(item.PreActionUserExit.Split('@')[1]);
                    else
                        MethodDependencies.Add(item.PreActionUserExit);
                }


                // remove all invalids for this callback
                IXPlmDocumentCollection workCollection = new CXPlmDocumentCollectionClass();

                // Children whose RETURN_GPLM Type is E, ignoring case, are left out and their
                // Message is logged as a warning; children without the structure or with another
                // Type stay. With Types E and W plus one child without the structure, two children
                // remain.
                foreach (IXPlmDocument d in pInput.Children)
                    if (d.ParameterList.getStructure("RETURN_GPLM") == null)
                        workCollection.Add(d);
                    else if (d.ParameterList.getStructure("RETURN_GPLM").FieldCollection.getItemByName2("Type").ToUpper() != "E")
                        workCollection.Add(d);
                    else
                        DCore.Log?.WriteWarning(d.ParameterList.getStructure("RETURN_GPLM").FieldCollection.getItemByName2("Message"));

                // Replacing Children means the main callback, the modification manager, the
                // post-action and Refresh all see only the surviving children.
                pInput.Children = workCollection;


                // execute main callback
                bool isSuccess2 = await RunCallback(item.Callback, item.InvokeDestination, item, pInput, pOutput, true);

                // A failed main callback ends the click, so no modification marking, post-action
                // or refresh happens.
                if (!isSuccess2)
                    return;

                // The main callback is recorded as written, without splitting at '@', and the
                // modification manager below runs once per remaining child with this name.
                MethodDependencies.Add(item.Callback);


                // modification manager
                if (pInput?.Children != null)
                    foreach (IXPlmDocument d in pInput.Children)
                        ParentModifikation(pInput, d, item.Callback);


                // do change post action
                if (!string.IsNullOrWhiteSpace(item.PostActionUserExit))
                {
                    // The same error filter runs again, so children marked with an error by the
                    // main callback are kept away from the post-action.
                    IXPlmDocumentCollection workCollection2 = new CXPlmDocumentCollectionClass();

                    foreach (IXPlmDocument d in pInput.Children)
                        if (d.ParameterList.getStructure("RETURN_GPLM") == null)
                            workCollection2.Add(d);
                        else if (d.ParameterList.getStructure("RETURN_GPLM").FieldCollection.getItemByName2("Type").ToUpper() != "E")
                            workCollection2.Add(d);
                        else
                            DCore.Log?.WriteWarning(d.ParameterList.getStructure("RETURN_GPLM").FieldCollection.getItemByName2("Message"));

                    pInput.Children = workCollection2;

                    // A failing post-action skips the notification and the refresh although the
                    // main callback has already run.
                    bool isSuccess3 = await RunCallback(item.PostActionUserExit, item.PostActionUserExitDestination, item, pInput, pOutput, true);

                    if (!isSuccess3)
                        return;

                    // Recorded the same way as the pre-action name.
                    if (item.PostActionUserExit.Contains('@'))
                        MethodDependencies.Add(item.PostActionUserExit.Split('@')[1]);
                    else
                        MethodDependencies.Add(item.PostActionUserExit);
                }


                // when everything is done we have to notify the parent, that we are done
                ((FenraTraUITreeListView)ParentControl.GetControl()).FenraTraTreeListViewContextMenu_ItemClick_Notify();

                // refresh after action
                this.ParentControl.Refresh(pInput, MethodDependencies, pOutput);
            }
            catch (Exception ex)
            {
                // The splash screen is hidden here because a callback that threw may have left it
                // shown.
                DCore.SplashScreen?.Show(false, false, false);

                DCore.Log?.WriteError(ex.ToString());
            }
        }





        /// <summary>
        /// IsInvokeDestination
        /// </summary>
        /// <param name="callback"></param>
        /// <param name="invokeDestination"></param>
        /// <param name="item"></param>
        /// <param name="pInput"></param>
        /// <param name="CallbackOutput"></param>
        /// <param name="isSuccess"></param>
        /// <returns></returns>
        private async Task<bool> RunCallback(string callback, string invokeDestination, FenraTraContextMenuItem item, IXPlmDocument pInput, IXPlmDocument CallbackOutput, bool isSuccess)
        {
            // Dispatches one callback to the target chosen by invokeDestination and returns
            // isSuccess, which every caller passes as true; paths that never set it report
            // success, including unknown destinations whose callback has no single '@'. Exceptions
            // thrown on this path are logged and turn the result into false.
            DCore.Log?.WriteDebug("");

            try
            {
                // The destination is compared upper-cased; a null destination throws here and the
                // catch below reports false.
                switch (invokeDestination.ToUpper())
                {
                    case "CAD":
                        // With no adapter list the CAD case does nothing and reports success.
                        if (DCore.CommonCADAdapter != null)
                        {
                            // Collects each distinct CadIdentifier in order of first appearance;
                            // children with A, B, A yield A then B, giving two groups.
                            List<string> allXmlCadIdentifiers = new List<string>();
                            foreach (IXPlmDocument d in pInput.Children)
                            {
                                if (!allXmlCadIdentifiers.Contains(d.ParameterList.FieldCollection.getItemByName2("CadIdentifier")))
                                    allXmlCadIdentifiers.Add(d.ParameterList.FieldCollection.getItemByName2("CadIdentifier"));
                            }

                            foreach (string cadIdentifier in allXmlCadIdentifiers)
                            {
                                // S E P A R A T E   D O C U M E N T S   B Y   C A D  
                                IXPlmDocument pInputMulti = new CXPlmDocumentClass() { Children = new CXPlmDocumentCollectionClass() };
                                // Each group shares the parent's parameter list, so every adapter
                                // sees the same call parameters as the whole selection.
                                pInputMulti.ParameterList = pInput.ParameterList;
                                
                                foreach (IXPlmDocument d in pInput.Children)
                                {
                                    if (cadIdentifier == d.ParameterList.FieldCollection.getItemByName2("CadIdentifier"))
                                        pInputMulti.Children.Add(d);
                                }


                                // L A U N C H   C A D
                                
                                // use "ForceApplicationLaunch" - Attribute nur wenn gesetzt und bool.TryParse auch true
                                bool ForceApplicationLaunch;
                                // Launch settings are taken from the group's child at index 1 only
                                // and apply to the whole group.
                                bool.TryParse(pInputMulti.Children[1].ParameterList.FieldCollection.getItemByName2("ForceApplicationLaunch"), out ForceApplicationLaunch);

                                string ProgID = pInputMulti.Children[1].ParameterList.FieldCollection.getItemByName2("ProgID");
                                // A launch is tried only when forced and a ProgID other than blank
                                // or UNKNOWN is given; otherwise the adapter is called directly.
                                if (ForceApplicationLaunch && (!string.IsNullOrWhiteSpace(ProgID) && ProgID.ToUpper() != "UNKNOWN"))
                                {
                                    object hostApp = null;
                                    try
                                    {
                                        // An instance already registered as running under the
                                        // ProgID is reused first.
                                        hostApp = System.Runtime.InteropServices.Marshal.GetActiveObject(ProgID);
                                    }
                                    catch (System.Runtime.InteropServices.COMException comEx)
                                    {
                                        // "Operation unavailable" (0x800401E3) MK_E_UNAVAILABLE  -  Returned by MkParseDisplayName when the moniker for the given display name cannot be found.
                                        if (comEx.ErrorCode == -2147221021)
                                            hostApp = Activator.CreateInstance(Type.GetTypeFromProgID(ProgID));
                                    }

                                    // failure message
                                    if (hostApp == null)
                                    {
                                        // Other COM errors also leave hostApp null and end up
                                        // here.
                                        FenraTraMessageBox.Show("The requested application '" + ProgID + "' could not be started. Action canceled.", "Attention", false, null, FenraTraMessageBox.PictureArt.Info);
                                        isSuccess = false;
                                        // This break leaves the loop over CAD identifiers, not the
                                        // switch, so later groups are skipped and false is
                                        // returned.
                                        break;
                                    }
                                }

                                // getting the right adapter
                                List<IXPlmCommonCADAdapter> MatchingCadAdapter = DCore.CommonCADAdapter.Where(x => x.CadIdentifier.ToLower() == cadIdentifier.ToLower()).ToList();
                                // Adapters are matched by identifier ignoring case; zero or
                                // several matches cancel only this group with a message, and the
                                // loop goes on.
                                if (MatchingCadAdapter.Count == 1)
                                {
                                    DCore.Log?.WriteDebug("InvokeCAD");

                                    // invoke
                                    IXPlmDocument pOutputMulti = null; // not set so far

                                    // The adapter runs on a thread-pool thread, so the UI thread
                                    // stays free while it is awaited.
                                    await Task.Run(() => { pOutputMulti = InvokeCAD(pInputMulti, MatchingCadAdapter.First(), callback, item.ShowSplashScreen); });
                                }
                                else
                                    FenraTraMessageBox.Show("Missing CADAdapter. Action canceled.", "Attention", false, null, FenraTraMessageBox.PictureArt.Info);
                            }
                        }
                        break;


                    case "PLM":
                        // The PLM path needs exactly one connector; with none or several nothing
                        // is called and success is still reported.
                        if (DCore.PLMConnector.Count == 1)
                        {
                            // InvokePLM catches and logs its own exceptions and shows RETURN_GPLM
                            // errors itself; the error markers it leaves on the children are then
                            // used by the filter in ExcecuteClick.
                            await Task.Run(() => { CallbackOutput = InvokePLM(pInput, DCore.PLMConnector.First(), callback, item.ShowSplashScreen); });
                        }
                        break;


                    case "SCRIPTENGINE":
                        // The splash screen is shown before the background run and hidden after it
                        // on this thread.
                        if (item.ShowSplashScreen)
                            this.DCore.SplashScreen?.Show(true, false, false);

                        // The script engine named on the item runs the callback method, and its
                        // bool result becomes the step's result.
                        await Task.Run(() => { isSuccess = DCore.RunScriptEngineCallback(item.ScriptEngine, callback, pInput, CallbackOutput, this.ParentControl as FenraTraUITreeListView); });

                        DCore.SplashScreen?.Show(false, false, false);
                        break;


                    case "WORKSPACE":
                        DependencyObject parentControl = this.ParentControl as DependencyObject;
                        System.Reflection.MethodInfo methodInfo = null;

                        // we expect every WorkspaceUC to be at top of wich ever dynamic generated hierarchy - that should happen
                        WorkspaceUC workspaceUC = this.ParentControl as WorkspaceUC;
                        // ParentControl is used itself when it is a WorkspaceUC; otherwise the
                        // nearest WorkspaceUC ancestor is searched.
                        if (workspaceUC == null)
                            workspaceUC = parentControl?.ParentOfType<WorkspaceUC>();
                        
                        // Without a workspace nothing is invoked and success is reported.
                        if (workspaceUC != null) // makes no sense to call this when not in context
                        {
                            Type objType = workspaceUC.GetType();
                            // Only a public method with the callback name is found, and it is
                            // called with pInput as its single argument.
                            methodInfo = objType.GetMethod(callback);

                            // Invoked through the workspace's Dispatcher, so the method runs on
                            // the thread that owns the control.
                            await workspaceUC.Dispatcher.InvokeAsync(() => { methodInfo.Invoke(workspaceUC, new object[] { pInput }); });
                        }
                        break;


                    case "DCORE":
                        Type objTypeDCORE = DCore.GetType();
                        // A public core method with this name is called on the current thread with
                        // pInput; if none exists, Invoke on the null result throws and the step
                        // reports false.
                        methodInfo = objTypeDCORE.GetMethod(callback);

                        if (item.ShowSplashScreen)
                            this.DCore.SplashScreen?.Show(true, false, false);

                        methodInfo.Invoke(DCore, new object[] { pInput });
                        DCore.SplashScreen?.Show(false, false, false);
                        break;


                    case "CUSTOMDIALOG":
                        // Without a custom object the dialog callback cannot run, so the step
                        // fails and the click stops.
                        if (this.CustomObject == null)
                        {
                            this.DCore.Log?.WriteWarning("Invalid ContextMenuAction - Custom object not set.");
                            isSuccess = false;
                            break;
                        }

                        try
                        {
                            if (item.ShowSplashScreen)
                                this.DCore.SplashScreen?.Show(true, false, false);

                            // invokeMethode
                            await Task.Run(() =>
                            {
                                // The call is bound at run time, so any object with a public
                                // DialogCallback taking engine name, callback, input and output
                                // can serve.
                                dynamic customObject = this.CustomObject;
                                customObject.DialogCallback(item.ScriptEngine, callback, pInput, CallbackOutput);
                            });

                            DCore.SplashScreen?.Show(false, false, false);
                        }
                        catch (Exception dialogEx)
                        {
                            // Exceptions from the background run are rethrown by the await and
                            // handled here rather than by the outer catch.
                            DCore.Log?.WriteError(dialogEx.ToString());
                            isSuccess = false;
                        }
                        break;


                    case "PARENT_TREELISTVIEW":
                        // GetControl must return a FenraTraUITreeListView; otherwise the cast
                        // throws and the step reports false.
                        FenraTraUITreeListView ParentTreeView = (FenraTraUITreeListView)ParentControl.GetControl();

                        Type objTypeTLV = ParentTreeView.GetType();
                        methodInfo = objTypeTLV.GetMethod(callback);

                        if (item.ShowSplashScreen)
                            this.DCore.SplashScreen?.Show(true, false, false);

                        methodInfo.Invoke(ParentTreeView, new object[] { pInput });
                        DCore.SplashScreen?.Show(false, false, false);
                        break;


                    case "CUSTOM":
                        // A null CustomObject throws here and the outer catch reports false.
                        Type t = this.CustomObject.GetType();
                        System.Reflection.MethodInfo mi = t.GetMethod(callback);
                        mi.Invoke(this.CustomObject, new object[] { pInput }); // no multi connectors possible
                        break;


                    case "SAVEPREVIEW":
                        // Unlike PARENT_TREELISTVIEW, ParentControl itself must be the tree view,
                        // and the callback is looked up on its Presenter.
                        FenraTraUITreeListView SaveParentTreeView = ParentControl as FenraTraUITreeListView;
                        if (SaveParentTreeView == null)
                        {
                            DCore.Log?.WriteError("case 'SAVEPREVIEW' - ParentControl is not of Type FenraTraUITreeListView.");
                            // Both logged failures in this case break without setting isSuccess,
                            // so the click continues.
                            break;
                        }

                        Type objTypeSavePreview = SaveParentTreeView.Presenter.GetType();
                        methodInfo = objTypeSavePreview.GetMethod(callback);

                        if (methodInfo == null)
                        {
                            DCore.Log?.WriteError("case 'SAVEPREVIEW' - Method '" + callback + "' not found.");
                            break;
                        }

                        methodInfo.Invoke(SaveParentTreeView.Presenter, new object[] { pInput });
                        break;


                    case "FILE":
                        Type objTypeFile = typeof(FenraTraFileUtilities);
                        // Only public static methods of FenraTraFileUtilities are found, which is
                        // why Invoke gets a null target.
                        methodInfo = objTypeFile.GetMethod(callback, System.Reflection.BindingFlags.Public
                                                                   | System.Reflection.BindingFlags.Static); // so wie im SAVEPREVIEW Code - has static keyword per se extra

                        methodInfo.Invoke(null, new object[] { pInput });
                        break;


                    default:
                        // with specific scriptnames @... call ScriptEngineCallback
                        string[] SEParameter = callback.Split('@');


                        if (SEParameter.Length == 2)
                        {
                            await Task.Run(() => { isSuccess = DCore.RunScriptEngineCallback(SEParameter[0], SEParameter[1], pInput, CallbackOutput, this.ParentControl as FenraTraUITreeListView); });
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
                isSuccess = false;
            }

            return isSuccess;
        }


        /// <summary>
        /// Plm invoke
        /// </summary>
        /// <param name="pInput"></param>
        /// <param name="plmconnector"></param>
        /// <param name="methodName"></param>
        /// <param name="showSplashScreen"></param>
        /// <returns></returns>
        private IXPlmDocument InvokePLM(IXPlmDocument pInput, IXPlmGenericPlmInterface plmconnector, string methodName, bool showSplashScreen)
        {
            // Runs on a background thread from RunCallback, calls the named connector method, then
            // reports RETURN_GPLM errors of the children. Returns the result when it is an
            // IXPlmDocument, otherwise null; on any exception it logs, hides the splash screen and
            // returns null.
            try
            {
                if (showSplashScreen)
                    DCore.SplashScreen?.Show(true, false, false);

                //dynamic invoke
                Type typePLMConnector = typeof(IXPlmGenericPlmInterface);
                // Lookup is on the interface type, so only interface members with exactly one
                // IXPlmDocument parameter match; a missing method yields null and the Invoke below
                // throws into the catch.
                System.Reflection.MethodInfo methodInfo = typePLMConnector.GetMethod(methodName, new Type[] { typeof(IXPlmDocument) });
                methodInfo.GetParameters();
                object plmOut = methodInfo.Invoke(plmconnector, new object[] { pInput });

                // R E T U R N   M E S S G A E
                string errorMessages = ReadReturnMessages(pInput, "RETURN_GPLM", "E"); // RETURN_GPLM ... "E"rror
                // Messages are shown only when at least one child carries an E entry.
                if (!string.IsNullOrWhiteSpace(errorMessages))
                {
                    // WPF windows need an STA thread and this method runs on a thread-pool thread,
                    // so the box gets its own STA thread; Join blocks until the user closes it.
                    Thread startUpThread = new Thread(new ThreadStart(() =>
                    {
                        FenraTraMessageBox.Show(errorMessages, "Attention", false, null, FenraTraMessageBox.PictureArt.Info);
                    }));

                    startUpThread.SetApartmentState(System.Threading.ApartmentState.STA);
                    startUpThread.Start();
                    startUpThread.Join(); //not so good - but the only way to synchronize it at once
                }

                DCore.SplashScreen?.Show(false, false, false);

                // Uses 'as', so a result that is not a document becomes null rather than an
                // exception.
                return plmOut as IXPlmDocument;
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
                DCore.SplashScreen?.Show(false, false, false);
            }

            return null;
        }


        /// <summary>
        /// We ask to read first level messages within the given structure name
        /// </summary>
        /// <param name="pInput"></param>
        /// <param name="returnStructureName"></param>
        /// <param name="MessageType"></param>
        /// <returns></returns>
        private string ReadReturnMessages(IXPlmDocument pInput, string returnStructureName, string MessageType)
        {
            // Builds one line per first-level child whose named structure has the given Type,
            // ignoring case, as 'ModelName : Message' plus a newline. For children X with Type e
            // and Message locked and Y with Type W, and MessageType E, the result is 'X : locked'
            // and a newline. Returns an empty string for a null document, null children or no
            // match.
            string retVal = string.Empty;

            if (pInput == null)
                return retVal;

            if (pInput.Children == null)
                return retVal;

            foreach (IXPlmDocument d in pInput.Children)
            {
                string modelName = d.ParameterList.FieldCollection.getItemByName2("ModelName");
                IStructure returnStructure = d.ParameterList.getStructure(returnStructureName);

                if (returnStructure != null)
                    if (returnStructure.FieldCollection.getItemByName2("Type").ToUpper() == MessageType.ToUpper()) // we are interested in
                        retVal += modelName + " : " + returnStructure.FieldCollection.getItemByName2("Message") + System.Environment.NewLine;
            }

            return retVal;
        }


        /// <summary>
        /// hub
        /// </summary>
        /// <param name="pInput"></param>
        /// <param name="cadConnector"></param>
        /// <param name="methodName"></param>
        /// <param name="showSplashScreen"></param>
        /// <returns></returns>
        private IXPlmDocument InvokeCAD(IXPlmDocument pInput, IXPlmCommonCADAdapter cadConnector, string methodName, bool showSplashScreen)
        {
            // Same reflection call as InvokePLM but on the CAD adapter interface and without
            // reading return messages; it returns the result as a document or null, and on
            // exceptions logs, hides the splash screen and returns null.
            try
            {
                DCore.Log?.WriteDebug("");

                if (showSplashScreen)
                    DCore.SplashScreen?.Show(true, false, false);

                //dynamic invoke
                Type cadAdapterType = typeof(IXPlmCommonCADAdapter);
                System.Reflection.MethodInfo methodInfo = cadAdapterType.GetMethod(methodName, new Type[] { typeof(IXPlmDocument) });

                object cadOut = methodInfo.Invoke(cadConnector, new object[] { pInput });

                DCore.Log?.WriteDebug("executeMethode.Invoke");
                DCore.SplashScreen?.Show(false, false, false);

                return cadOut as IXPlmDocument;
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
                DCore.SplashScreen?.Show(false, false, false);
            }

            return null;
        }


        /// <summary>
        /// run a lambda within an STA thread and awaiting it with a Task
        /// </summary>
        /// <param name="func"></param>
        /// <returns></returns>
        private Task RunTaskSTA(Action func)
        {
            // The task completes when func returns and faults with func's exception, so awaiting
            // it rethrows that exception on the awaiting side; the thread is not joined.
            TaskCompletionSource<object> tcs = new TaskCompletionSource<object>();

            Thread startUpThread = new Thread(new ThreadStart(() =>
            {
                try
                {
                    func();
                    tcs.SetResult(null);
                }
                catch(Exception ex)
                {
                    tcs.SetException(ex);
                }
            }));

            // The apartment must be set before Start, since it can no longer be changed
            // afterwards.
            startUpThread.SetApartmentState(System.Threading.ApartmentState.STA);
            startUpThread.Start();

            return tcs.Task;
        }


        /// <summary>
        /// modification manager
        /// </summary>
        /// <param name="rootdoc"></param>
        /// <param name="output"></param>
        /// <param name="callback"></param>
        private void ParentModifikation(IXPlmDocument rootdoc, IXPlmDocument output, string callback)
        {
            // Marks the twins of every child of rootdoc as having a modified parent after
            // ReviseObject, CopyObject or CreateObject; other callbacks do nothing. Levels come
            // from the options structure of config and are overridden by the ModifyFather field of
            // output.
            if (output == null)
                return;

            if (output.ParameterList == null)
                return;

            // === modification managment START
            if (callback == "ReviseObject" || callback == "CopyObject" || callback == "CreateObject")
            {
                // The options structure is the one named by the core's CDTNames.
                IFieldCollection ParameterDictionary = config.getStructure(DCore.CDTNames.StructureName_Options).FieldCollection;
                bool isCopyObject = (callback == "CopyObject");

                string ModificationLevelParentString = ParameterDictionary?.getItemByName2("ModificationLevelParent");
                // A blank ModificationLevelParent option switches the marking off.
                if (string.IsNullOrWhiteSpace(ModificationLevelParentString))
                    return; // nothing to do, no information for us

                int ModificationLevelParent = 1;
                string ModificationLevelParentDisabledString = ParameterDictionary?.getItemByName2("ModificationLevelParentDisabled");
                int ModificationLevelParentDisabled = 1;

                // Both levels default to 1 and fall back to 1 when their text does not parse; an
                // empty disabled level also keeps 1.
                if (ModificationLevelParentDisabledString.Length > 0 && !int.TryParse(ModificationLevelParentDisabledString, out ModificationLevelParentDisabled)) // if not set try a fallback to 1 which is best guess
                    ModificationLevelParentDisabled = 1;
                if (ModificationLevelParentString.Length > 0 && !int.TryParse(ModificationLevelParentString, out ModificationLevelParent)) // if not set try a fallback to 1 which is best guess
                    ModificationLevelParent = 1;

                // Without a ModifyFather field on output no twin is marked. When the field parses,
                // its value replaces both levels; with options 2 and 3 and a field value 0, both
                // become 0.
                IField ModifyFatherField = output.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModifyFather);
                if (ModifyFatherField != null)
                {
                    int tryLevelParent;
                    if (int.TryParse(ModifyFatherField.StringValue, out tryLevelParent))
                    {
                        ModificationLevelParent = tryLevelParent;
                        ModificationLevelParentDisabled = tryLevelParent;
                    }


                    // The loop covers all children of rootdoc, not only output; output only
                    // supplies the field that enables and overrides the levels.
                    foreach (IXPlmDocument document in rootdoc.Children)
                    {

                        CXPlmDocumentCollection twinCollection = document.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection).Value as CXPlmDocumentCollection;

                        // Children whose twin collection field holds no CXPlmDocumentCollection
                        // are skipped.
                        if (twinCollection == null)
                            continue;

                        // normalerweise diese Noeds aktualisieren:
                        // - Dokument selbst
                        // - parent
                        // - twin
                        // - eingeklappte Kinder
                        // -> Das ist gleichbedeutend mit der Rekursion:
                        for (int i = 1, maxTwin = twinCollection.Count; i <= maxTwin; i++)
                        {
                            // Twins are walked from index 1 through Count; only twins present in
                            // the tree model's FlatContent are marked, with isCopyObject passed
                            // on.
                            IXPlmDocument twin = twinCollection[i];

                            // touch the master (if able) - this is our root element with unexpanded children
                            if (((FenraTraUITreeListView)ParentControl.GetControl()).Model.FlatContent.ContainsKey(twin))
                                ((FenraTraUITreeListView)ParentControl.GetControl()).Model.FlatContent[twin].setModifiedParent(ModificationLevelParent, ModificationLevelParentDisabled, isCopyObject, false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Aggregate all MetaData calls to one
        /// </summary>
        /// <param name="contentDocuments"></param>
        /// <param name="configParameters"></param>
        /// <param name="preActionUserExit"></param>
        /// <param name="postActionUserExit"></param>
        public void MetadataForAll(IXPlmDocument contentDocuments, IParameterList configParameters, string preActionUserExit, string postActionUserExit)
        {
            // Builds a root from the configuration, the invoker tag and an empty document, fills
            // it from contentDocuments with GrubChildDocs and hands it to MetaDataFor_RUN;
            // exceptions are logged, not thrown.
            DCore.Log?.WriteDebug("");

            try
            {
                IXPlmDocument rootdoc = MenuCallHelper.BuildGenericInputDocument(configParameters, new CXPlmDocumentClass(), this.InvokerTag);
                MenuCallHelper.GrubChildDocs(rootdoc, contentDocuments);

                MetaDataFor_RUN(rootdoc, preActionUserExit, postActionUserExit);
            }
            catch(Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }


        /// <summary>
        /// Aggregate all MetaData calls to one
        /// </summary>
        /// <param name="configParameters"></param>
        /// <param name="preActionUserExit"></param>
        /// <param name="postActionUserExit"></param>
        public void MetaDataForModelModified(IParameterList configParameters, string preActionUserExit, string postActionUserExit)
        {
            // Same as MetadataForAll, but the root is built around the tree's model-modified
            // documents; if the control is not a FenraTraUITreeListView the cast throws and is
            // logged.
            DCore.Log?.WriteDebug("");

            try
            {
                IXPlmDocument rootdoc = MenuCallHelper.BuildGenericInputDocument(configParameters, ((FenraTraUITreeListView)this.ParentControl.GetControl()).GetModelModifiedDocuments(), this.InvokerTag);

                MetaDataFor_RUN(rootdoc, preActionUserExit, postActionUserExit);
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }


        /// <summary>
        /// Aggregate all MetaData calls to one
        /// </summary>
        /// <param name="configParameters"></param>
        /// <param name="preActionUserExit"></param>
        /// <param name="postActionUserExit"></param>
        public void MetaDataForWorkspaceModified(IParameterList configParameters, string preActionUserExit, string postActionUserExit)
        {
            // Same as MetaDataForModelModified, but with the workspace-modified documents.
            DCore.Log?.WriteDebug("");

            try
            {
                IXPlmDocument rootdoc = MenuCallHelper.BuildGenericInputDocument(configParameters, ((FenraTraUITreeListView)this.ParentControl.GetControl()).GetWorkspaceModifiedDocuments(), this.InvokerTag);

                MetaDataFor_RUN(rootdoc, preActionUserExit, postActionUserExit);
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }


        /// <summary>
        /// aggregated
        /// </summary>
        /// <param name="rootdoc"></param>
        /// <param name="preActionUserExit"></param>
        /// <param name="postActionUserExit"></param>
        private void MetaDataFor_RUN(IXPlmDocument rootdoc, string preActionUserExit, string postActionUserExit)
        {
            // Runs synchronously on the caller's thread: an optional pre-action script, one
            // GetMetaData call on the single PLM connector for the whole root, then an optional
            // post-action script.
            try
            {

                if (rootdoc == null)
                    return;

                if (rootdoc.Children == null)
                    return;

                if (rootdoc.Children.Count == 0)
                    return;

                // Nothing runs for a missing root, a root without children or when there is not
                // exactly one PLM connector.
                if (DCore.PLMConnector.Count != 1)
                    return;

                // better to be done ... never mind
                if (preActionUserExit == null)
                    preActionUserExit = "";

                // Null exits become empty strings so Split cannot fail; an empty string splits
                // into one part and is skipped.
                if (postActionUserExit == null)
                    postActionUserExit = "";

                // with specific scriptnames @... call ScriptEngineCallback
                string[] SEPreActionParameter = preActionUserExit.Split('@');
                // Only exits of the form Engine@Method run; anything else is ignored.
                string[] sEPostActionParameter = postActionUserExit.Split('@');


                // Both scripts write into this one output document, which is not passed on after
                // this method.
                IXPlmDocument CallbackOutput = new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };

                // pre action - not required
                bool isSuccess = true;
                if (SEPreActionParameter.Length == 2)
                {
                    // A false result from the pre-action skips GetMetaData, but the post-action
                    // still runs.
                    isSuccess = DCore.RunScriptEngineCallback(SEPreActionParameter[0], SEPreActionParameter[1], rootdoc, CallbackOutput, this.ParentControl as FenraTraUITreeListView);
                }

                // Get MetaData Call
                if (isSuccess)
                    DCore.PLMConnector.First().GetMetaData(rootdoc);


                // post action - not required
                if (sEPostActionParameter.Length == 2)
                {
                    // The post-action result is ignored.
                    DCore.RunScriptEngineCallback(sEPostActionParameter[0], sEPostActionParameter[1], rootdoc, CallbackOutput, this.ParentControl as FenraTraUITreeListView);
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }

    }
}
