/*
 * Builds a tree of WPF context menu entries from ContextMenuItem configuration, and runs the
 * callbacks each entry is configured with against the selected items. Each entry resolves the
 * core, the PLM connector, the search connector and the view-model provider from the container,
 * and the constructor recurses into child items, re-raising every child's CloseDialog on the
 * parent. SetCommandOwner must then be called on the root so each command is bound to the owner's
 * executed handler, and ApplyConditions enables or disables entries against the current selection.
 * ExecuteCommand packs the items into one input document and runs the optional pre-action user
 * exit, the main callback and the optional post-action user exit in that order. Each call is
 * dispatched by its destination to a view model or connector method via reflection, or to the core
 * user-exit handler, and afterwards the events requested in the output are raised and the items
 * and the owner are refreshed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using com.fenratra.RalnoLio.Interfaces;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using Telerik.Windows.Controls;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class ContextMenuViewModel : ViewModelBase
    {
        #region Constants

        /// <summary>
        /// BuildInput writes this value into the "Invoker" field of every input document, replacing
        /// any value that came from the dialog config.
        /// </summary>
        private const string Invoker = "SearchDialog";

        #endregion Constants
        
        #region Private Fields

        private ContextMenuItem contextMenuItem;
        private IContextMenuOwner contextMenuOwner;
        private readonly Core core;

        private readonly IXPlmGenericPlmInterface plmConnector;
        private readonly IXPlmGenericSearchInterface searchConnector;
        /// <summary>
        /// Filled once by the constructor; ApplyConditions reads this cached value and does not
        /// query the connector again.
        /// </summary>
        private bool isPlmConnected;
        private readonly IViewModelProvider viewModelProvider;
        private bool isEnabled = true;
        private bool isSeparator;

        #endregion Private Fields

        /// <summary>
        /// InvokeEvent finds this event's field by name through reflection. The name must therefore
        /// match the field names listed in the InvokeEvents output structure, and the CloseDialog
        /// forwarding from child entries.
        /// </summary>
        public event EventHandler<IXPlmDocument> CloseDialog;

        #region Public Properties

        public RoutedUICommand Command { get; set; }
        
        public bool IsCheckable { get; set; }

        public bool IsChecked { get; set; }

        /// <summary>
        /// A TextBlock rather than a string, so that SetCommand can append a smaller hotkey run
        /// after the label text.
        /// </summary>
        public TextBlock Text { get; set; }

        public string InputGestureText { get; set; }

        public bool IsEnabled
        {
            get
            {
                return isEnabled;
            }
            set
            {
                // Notifies only on a real change, so repeated ApplyConditions passes with the same
                // result do not refresh bindings.
                if (value != isEnabled)
                {
                    isEnabled = value;
                    OnPropertyChanged(nameof(IsEnabled));
                }
            }
        }

        public bool IsSeparator
        {
            get
            {
                return isSeparator;
            }
            set
            {
                if (isSeparator != value)
                {
                    isSeparator = value;
                    OnPropertyChanged(nameof(IsSeparator));
                }
            }
        }

        /// <summary>
        /// Stays null for leaf entries whose ChildItems is null, so every walk over the tree checks
        /// for null rather than for an empty collection.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<ContextMenuViewModel> SubItems { get; }
        
        /// <summary>
        /// Builds a new Image on every read from the item's icon path taken relative to
        /// MainDialog.GraphicsDir. It returns null when no icon is configured or the file is
        /// missing, and also when loading throws, which is logged as a warning.
        /// </summary>
        public Image Icon
        {
            get
            {
                try
                {
                    var iconPath = contextMenuItem?.Icon;
                    if (string.IsNullOrWhiteSpace(iconPath))
                    {
                        return null;
                    }

                    var path = System.IO.Path.Combine(MainDialog.GraphicsDir, iconPath);
                    if (!System.IO.File.Exists(path))
                    {
                        return null;
                    }

                    var bitmap = new BitmapImage();
                    bitmap.BeginInit();
                    bitmap.UriSource = new Uri(path, UriKind.Absolute);
                    bitmap.EndInit();
                    // Freezing makes the bitmap immutable, which lets WPF share it and read it
                    // from other threads.
                    bitmap.Freeze();

                    var image = new Image();
                    if (bitmap != null)
                    {
                        image.Source = bitmap;
                    }
                    
                    image.Stretch = System.Windows.Media.Stretch.None;
                    return image;
                }
                catch (Exception ex)
                {
                    core.Log?.WriteWarning("Creation of context menu icon failed." + ex.Message);
                    return null;
                }
            }
        }
       
        #endregion Public Properties

        #region Constructor

        /// <summary>
        /// The four dependencies are resolved outside the try, so a failed Resolve reaches the
        /// caller. A failure after that point is only logged, which can leave the entry without a
        /// command or without SubItems.
        /// </summary>
        public ContextMenuViewModel(ContextMenuItem menuItem, Container container)
        {
            core = container.Resolve<Core>(ContainerKey.Core);
            plmConnector = container.Resolve<IXPlmGenericPlmInterface>(ContainerKey.PLMConnector);
            searchConnector = container.Resolve<IXPlmGenericSearchInterface>(ContainerKey.SearchConnector);
            viewModelProvider = container.Resolve<IViewModelProvider>(ContainerKey.ViewModelProvider);

            try
            {
                core.Log?.Enter(nameof(ContextMenuViewModel));

                contextMenuItem = menuItem;
                Text = new TextBlock { Text = menuItem.Text };
                IsEnabled = true;
                // Written to the field, not to the property, so no change notification is raised
                // while the entry is still being built.
                isSeparator = menuItem.IsSeperator;
                // Queried for every entry, children included, so building a menu tree calls the
                // connector once per item.
                isPlmConnected = IsPLMConnected();

                // Runs before the children are built; it needs contextMenuItem and Text, which are
                // set just above.
                SetCommand();

                if (menuItem.ChildItems == null)
                {
                    return;
                }

                SubItems = new System.Collections.ObjectModel.ObservableCollection<ContextMenuViewModel>();
                foreach (ContextMenuItem item in menuItem.ChildItems)
                {
                    var contextMenuViewModel = new ContextMenuViewModel(item, container);
                    // Re-raises a child's CloseDialog on this entry with this entry as sender, so
                    // a handler on the root receives it from any depth of the menu.
                    contextMenuViewModel.CloseDialog += (object sender, IXPlmDocument e) => { InvokeEvent(nameof(CloseDialog), e);};
                    SubItems.Add(contextMenuViewModel);
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        #endregion Constructor
        
        /// <summary>
        /// Child entries are evaluated first and independently, so a disabled parent does not
        /// disable its children. Conditions are ANDed and compared case-insensitively; unknown
        /// names are ignored, and the first one that fails stops the loop. An entry without
        /// CallbackConditions keeps whatever IsEnabled it already had. Example: conditions
        /// ["SingleSelect", "CLB"] with two items selected: SINGLESELECT sets false, the loop
        /// breaks, and IsEnabled becomes false without the CLB check. Any exception is logged and
        /// leaves IsEnabled unchanged.
        /// </summary>
        public void ApplyConditions(IEnumerable<ItemViewModel> items)
        {
            try
            {
                if (SubItems != null)
                {
                    foreach (var subItem in SubItems)
                    {
                        subItem.ApplyConditions(items);
                    }
                }

                if (contextMenuItem.CallbackConditions == null)
                {
                    return;
                }

                bool isEnabled = true;
                foreach (var condition in contextMenuItem.CallbackConditions)
                {
                    switch (condition.ToUpper())
                    {
                        case ("PLM"):
                            // Uses the connection state cached at construction.
                            if (!isPlmConnected)
                            {
                                isEnabled = false;
                            }
                            break;

                        case ("CLB"):
                            // Every selected item must carry the collaboration structure. An empty
                            // selection passes. This break only leaves the item loop; the
                            // condition loop is stopped by the check after the switch.
                            foreach (var item in items)
                            {
                                var colaboration = item.Document?.ParameterList?.getStructure(core.DataTypeNames.StructureName_Collaboration);
                                if (colaboration == null)
                                {
                                    isEnabled = false;
                                    break;
                                }
                            }
                            break;

                        case "EMPTY":
                            // Enables the entry only when nothing is selected. A null item list
                            // counts as empty here, unlike in the other cases.
                            if (items != null && items.Any())
                            {
                                isEnabled = false;
                            }
                            break;

                         case "SINGLESELECT":
                            // Requires exactly one selected item; ExecuteCommand applies the same
                            // check again before running anything.
                            if (items.Count() != 1)
                            {
                                isEnabled = false;
                            }
                            break;
                    }

                    if (!isEnabled)
                    {
                        break;
                    }
                }

                // Assigned through the property so that bound menu items are notified when the
                // state changes.
                IsEnabled = isEnabled;
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Separators get no command. Every other entry gets a ContextMenuCommand, and a key
        /// gesture only when a Hotkey is set. The modifier flags are ORed together, and the label
        /// prefix is built in list order. Example: modifiers [Control, Shift] with Hotkey F5 give
        /// the flags Control|Shift and the text "CTRL+SHIFT+". The label gets "  [CTRL+SHIFT+F5]"
        /// at font size 10, and InputGestureText becomes "CTRL+SHIFT+F5".
        /// </summary>
        private void SetCommand()
        {
            try
            {
                if (contextMenuItem.IsSeperator)
                {
                    return;
                }

                Command = new ContextMenuCommand(this);

                if (contextMenuItem.Hotkey == Key.None)
                {
                    return;
                }

                var modifierKeys = ModifierKeys.None;
                var modifierKeysText = "";
                if (contextMenuItem.HotkeyModifiers != null)
                {
                    foreach (var mod in contextMenuItem.HotkeyModifiers)
                    {
                        modifierKeys = modifierKeys | mod;
                        switch (mod)
                        {
                            case ModifierKeys.Control:
                                modifierKeysText += "CTRL+";
                                break;

                            // A combined Alt|Control entry still adds its flags through the OR
                            // above, but contributes no text.
                            case ModifierKeys.Alt | ModifierKeys.Control:
                                break;

                            case ModifierKeys.Alt:
                                modifierKeysText += "ALT+";
                                break;

                            case ModifierKeys.Shift:
                                modifierKeysText += "SHIFT+";
                                break;

                            case ModifierKeys.Windows:
                                modifierKeysText += "WND+";
                                break;
                        }
                    }
                }

                Text.Inlines.Add(new Run("  [" + modifierKeysText + contextMenuItem.Hotkey.ToString() + "]")
                {
                    FontSize = 10,
                });

                InputGestureText = modifierKeysText + contextMenuItem.Hotkey.ToString();

                // If KeyGesture rejects the key and modifier pair, the exception is logged; the
                // label run and InputGestureText have already been set by then.
                Command.InputGestures.Add(new KeyGesture(contextMenuItem.Hotkey, modifierKeys));
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Records the owner used later by ExecuteCommand for refreshing, then walks the whole
        /// tree. Each entry with a command adds a binding to the shared collection, and all
        /// bindings route execution to the same owner handler. Until this has been called the
        /// commands have no binding, and calling it twice adds each binding twice.
        /// </summary>
        internal void SetCommandOwner(IContextMenuOwner ownerControl, CommandBindingCollection commandBindings)
        {
            try
            {
                core.Log?.Enter(nameof(SetCommandOwner));

                contextMenuOwner = ownerControl;
                if (Command != null)
                {
                    commandBindings.Add(new CommandBinding(Command, contextMenuOwner.ExecutedRoutedEventHandler));
                }

                if (SubItems == null)
                {
                    return;
                }

                foreach (ContextMenuViewModel subContextMenuViewModel in SubItems)
                {
                    subContextMenuViewModel.SetCommandOwner(ownerControl, commandBindings);
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Returns without doing anything when the item config or the item list is null. It also
        /// does nothing when SINGLESELECT is configured and the item count is not exactly one,
        /// whatever IsEnabled says. The same pInput and pOutput pass through all three callbacks,
        /// so each stage sees the changes made by the one before it.
        /// </summary>
        public async void ExecuteCommand(IEnumerable<ItemViewModel> items)
        {
            core.Log?.Enter(nameof(ExecuteCommand));

            if (contextMenuItem == null)
            {
                return;
            }

            if (items == null)
            {
                return;
            }

            if (contextMenuItem.CallbackConditions != null && contextMenuItem.CallbackConditions.Any(x => x.ToUpper() == "SINGLESELECT") && items.Count() != 1)
            {
                return;
            }

            var pInput = BuildInput(items);
            var pOutput = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass()
            };
            // Removing error structures in child documents, so that the callback does not acticate the error mechanism prematurely.
            foreach (IXPlmDocument child in pInput.Children)
            {
                child.ParameterList.StructureCollection.RemoveByName("RETURN_GPLM");
            }

            if (!string.IsNullOrWhiteSpace(contextMenuItem.PreActionUserExit))
            {
                // A failed pre-action exit stops the command. On success, children whose
                // RETURN_GPLM type is "E" are dropped before the main callback runs.
                if (!await RunCallback(contextMenuItem.PreActionUserExit, contextMenuItem.PreActionUserExitDestination, pInput, pOutput))
                {
                    return;
                }
                EvaluateCallbackResult(pInput);
            }

            // The main callback's result is not checked; the post-action exit and the event
            // handling run whether it succeeded or not.
            await RunCallback(contextMenuItem.Callback, contextMenuItem.CallbackDestination, pInput, pOutput);

            if (!string.IsNullOrWhiteSpace(contextMenuItem.PostActionUserExit))
            {
                // Filters out children that failed in the main callback before the post-action
                // exit sees them. Without a post-action exit no filtering happens, and the events
                // below receive the unfiltered input.
                EvaluateCallbackResult(pInput);
                if (!await RunCallback(contextMenuItem.PostActionUserExit, contextMenuItem.PostActionUserExitDestination, pInput, pOutput))
                {
                    return;
                }
            }

            // Reached only when the post-action exit, if there is one, has succeeded.
            InvokeEvents(pInput, pOutput);

            foreach (ItemViewModel item in items)
            {
                item.RefreshData();
            }

            contextMenuOwner?.RefreshData();
            core.Log?.Leave();
        }

        

        /// <summary>
        /// The parameter list starts as a clone of DialogConfig, and a "ContextMenuConfig"
        /// structure carries a clone of the Config fields. The load options are added, each
        /// selected item's Document becomes a child, and the Invoker field is set or overwritten.
        /// For callback type BRANCH, every descendant is also appended as a direct child.
        /// </summary>
        private IXPlmDocument BuildInput(IEnumerable<ItemViewModel> items)
        {
            var pInput = new CXPlmDocumentClass();
            pInput.ParameterList = contextMenuItem.DialogConfig.clone();

            var configStructure = new CStructureClass();
            configStructure.Name = "ContextMenuConfig";
            configStructure.FieldCollection = contextMenuItem.Config.clone();

            // Load Options
            var controlDefinition = "LoadOptionsViewModel@AddLoadOptions";
            // Uses the same reflection route as VIEWMODEL callbacks, with no output document. If
            // the provider has no LoadOptionsViewModel, nothing is added and no error is logged.
            InvokeViewModelMethod(controlDefinition, pInput, null);

            pInput.ParameterList.StructureCollection.Add(configStructure);
            pInput.Children = new CXPlmDocumentCollectionClass();
            foreach (ItemViewModel item in items)
            {
                pInput.Children.Add(item.Document);
            }

            var invokerField = pInput.ParameterList.FieldCollection.getItemByName("Invoker");
            if (invokerField == null)
            {
                pInput.ParameterList.FieldCollection.AddField("Invoker", Invoker);
            }
            else
            {
                invokerField.Value = Invoker;
            }

            // The callback type is compared case-insensitively; a null type skips the flattening.
            if (contextMenuItem.CallbackType?.ToUpper() == "BRANCH")
            {
                foreach (IXPlmDocument doc in pInput.Children)
                {
                    GrubChildDocs(pInput, doc);
                }
            }

            return pInput;
        }

        /// <summary>
        /// Rebuilds the child collection, keeping documents that have no RETURN_GPLM structure or
        /// whose Type, compared case-insensitively, is not "E". Each dropped document's Message is
        /// logged as a warning. Example: three children where only the second has Type "e" leave a
        /// collection holding the first and the third.
        /// </summary>
        private void EvaluateCallbackResult(IXPlmDocument pInput)
        {
            var newChildDocCollection = new CXPlmDocumentCollectionClass();
            foreach (IXPlmDocument childDoc in pInput.Children)
            {
                var errorStructure = childDoc.ParameterList.getStructure("RETURN_GPLM");
                if (errorStructure == null)
                {
                    // no errors occured
                    newChildDocCollection.Add(childDoc);
                    continue;
                }

                if (errorStructure.FieldCollection.getItemByName2("Type").ToUpper() != "E")
                {
                    // no "real" error occured only information or warning
                    newChildDocCollection.Add(childDoc);
                    continue;
                }

                // Error occured, do not add child doc to new collection
                core.Log?.WriteWarning(errorStructure.FieldCollection.getItemByName2("Message"));
                continue;
            }
            pInput.Children = newChildDocCollection;
        }

        /// <summary>
        /// Appends all descendants of childDoc to rootDoc.Children depth first, creating the
        /// collection when it is null. Example: A has children B and C, and B has child D; the call
        /// for A appends B, D and C in that order.
        /// </summary>
        private void GrubChildDocs(IXPlmDocument rootDoc, IXPlmDocument childDoc)
        {
            if (childDoc?.Children == null)
            {
                return;
            }

            foreach (IXPlmDocument doc in childDoc.Children)
            {
                if (rootDoc.Children == null)
                {
                    rootDoc.Children = new CXPlmDocumentCollectionClass();
                }
                rootDoc.Children.Add(doc);
                GrubChildDocs(rootDoc, doc);
            }
        }

        /// <summary>
        /// Shows the wait cursor unless DisableWaitCurser is set, and always clears it in finally.
        /// The destination is compared case-insensitively, and a null or unknown destination falls
        /// through to the user-exit route. VIEWMODEL, PLM and PLMSEARCH count as success as soon as
        /// the call returns, because InvokeMethod logs and swallows its own errors. PLM and
        /// PLMSEARCH report false when their connector is null.
        /// </summary>
        private async Task<bool> RunCallback(string callback, string invokeDestination, IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            core.Log?.Enter(nameof(RunCallback));
            bool isSuccess = false;
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                if (contextMenuItem.DisableWaitCurser)
                {
                    Mouse.OverrideCursor = null;
                }

                switch (invokeDestination?.ToUpper() ?? "")
                {
                    case "VIEWMODEL":
                        // The callback runs on a thread-pool thread through Task.Run; the awaits
                        // are what keep the three stages in order.
                        await Task.Run(() => { InvokeViewModelMethod(callback, pInput, pOutput); });
                        isSuccess = true;
                        break;

                    case "PLM":
                        if (plmConnector != null)
                        {
                            await Task.Run(() => { InvokeMethod(plmConnector, callback, pInput, pOutput); });
                            isSuccess = true;
                        }
                        break;

                    case "PLMSEARCH":
                        if (searchConnector != null)
                        {
                            await Task.Run(() => { InvokeMethod(searchConnector, callback, pInput, pOutput); });
                            isSuccess = true;
                        }
                        break;

                    case "SCRIPTENGINE":
                        // Will be executed by default
                    default:
                        // The only route whose result comes from the callback's own return value.
                        await Task.Run(() => { isSuccess = RunUserExit(callback, pInput, pOutput); }); 
                        break;
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
                isSuccess = false;
            }
            finally
            {
                Mouse.OverrideCursor = null;
                core.Log?.Leave();
            }
            return isSuccess;
        }

        /// <summary>
        /// Expects the form "part@part" and passes the two parts to core.HandleUserExit. Example:
        /// "Scripts@Run" calls HandleUserExit("Scripts", "Run", ...). "a@b@c", a string without
        /// "@", and an empty action all return false.
        /// </summary>
        private bool RunUserExit(string action, IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            try
            {
                core.Log?.Enter(nameof(RunUserExit));
                if (string.IsNullOrEmpty(action))
                {
                    return false;
                }
                string[] userExitParts = action.Split('@');
                if (userExitParts.Length == 2)
                {
                    return core.HandleUserExit(userExitParts[0], userExitParts[1], pInput, pOutput);
                }
                return false;
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
                return false;
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Finds a public method on T that takes a single IXPlmDocument, and calls it with pInput
        /// only. pOutput is never passed to it; when the method returns an IXPlmDocument, that
        /// document's ParameterList replaces pOutput's. Void methods leave pOutput untouched.
        /// Exceptions thrown inside the invoked method arrive wrapped in TargetInvocationException
        /// and are logged.
        /// </summary>
        private void InvokeMethod<T>(T instance, string methodName, IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            try
            {
                core.Log?.Enter(nameof(InvokeMethod));

                // T is the static type here, so for the connectors only members of the connector
                // interfaces are found; view models pass their runtime type instead.
                MethodInfo method = typeof(T).GetMethod(methodName, new Type[] { typeof(IXPlmDocument) });
                if (method == null)
                {
                    core.Log?.WriteError("Context menu execution error: Method " + methodName + " not found in T");
                    return;
                }
                if (method.Invoke(instance, new object[] { pInput }) is IXPlmDocument returnDoc)
                {
                    pOutput.ParameterList = returnDoc.ParameterList;
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Expects "ViewModelName@Method" and quietly does nothing for any other form, or when the
        /// provider is missing or has no view model under that name. InvokeMethod is closed over
        /// the view model's runtime type so that methods of the concrete class are found.
        /// </summary>
        private void InvokeViewModelMethod(string callback, IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            try
            {
                core.Log?.Enter(nameof(InvokeViewModelMethod));

                var callbackParts = callback.Split('@');
                if (callbackParts.Length != 2)
                {
                    return;
                }

                if (callbackParts[0] == "DocumentListViewModel") // ListViewModel is the old name of DocumentListViewModel in V1.
                {
                    callbackParts[0] = "ListViewModel";
                }

                var viewModel = viewModelProvider?.GetViewModel(callbackParts[0]);
                if (viewModel == null)
                {
                    return;
                }

                GetType()
                    .GetMethod(nameof(InvokeMethod), BindingFlags.NonPublic | BindingFlags.Instance)?
                    .MakeGenericMethod(viewModel.GetType())
                    .Invoke(this, new object[] { viewModel, callbackParts[1], pInput, pOutput });
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Reads the output structure named by core.DataTypeNames.StructureName_InvokeEvents. Each
        /// field name must match an event field on this class, and its value is parsed by
        /// ConfigResolver.StrToBool. Example: a field CloseDialog with value "true" raises
        /// CloseDialog with the filtered pInput. Names that match no field are skipped by
        /// InvokeEvent.
        /// </summary>
        private void InvokeEvents(IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            try
            {
                core.Log?.Enter(nameof(InvokeEvents));
                var fieldCollection = pOutput?.ParameterList?.getStructure(core.DataTypeNames.StructureName_InvokeEvents)?.FieldCollection;
                if (fieldCollection == null)
                {
                    return;
                }

                foreach (IField field in fieldCollection)
                {
                    if (ConfigResolver.StrToBool(field.StringValue))
                    {
                        InvokeEvent(field.Name, pInput);
                    }
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Reads the event's private instance field by name; it is null when nothing is subscribed,
        /// so the method returns. Each handler is invoked by reflection with this entry as sender.
        /// An exception in one handler is logged and skips the handlers after it.
        /// </summary>
        private void InvokeEvent(string eventName, IXPlmDocument e)
        {
            try
            {
                core.Log?.Enter(nameof(InvokeEvent));
                var flags = BindingFlags.NonPublic | BindingFlags.Instance;
                if (!(GetType().GetField(eventName, flags)?.GetValue(this) is MulticastDelegate multicast))
                {
                    return;
                }

                foreach (var del in multicast?.GetInvocationList())
                {
                    del.Method.Invoke(del.Target, new object[] { this, e });
                }
            }
            catch (Exception ex)
            {
                core.Log?.WriteError(ex.ToString());
            }
            finally
            {
                core.Log?.Leave();
            }
        }

        /// <summary>
        /// Sends an empty parameter list to IsConnected and reads "connected", falling back to
        /// "ISCONNECTED" when that is blank. Only "1", "-1" or "true", in any letter case, count as
        /// connected. Example: "True" gives true, while "0" or "yes" gives false. A null connector
        /// gives false.
        /// </summary>
        private bool IsPLMConnected()
        {
            var inDoc = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass()
            };
            var connectionDoc = plmConnector?.IsConnected(inDoc);
            if (connectionDoc == null)
            {
                return false;
            }
            var connectedValue = connectionDoc?.ParameterList?.FieldCollection?.getItemByName2("connected");
            if (string.IsNullOrWhiteSpace(connectedValue))
            {
                connectedValue = connectionDoc?.ParameterList?.FieldCollection?.getItemByName2("ISCONNECTED");
            }

            connectedValue = connectedValue?.ToLower();
            return connectedValue == "1" || connectedValue == "-1" || connectedValue == "true";
        }
    }
}
