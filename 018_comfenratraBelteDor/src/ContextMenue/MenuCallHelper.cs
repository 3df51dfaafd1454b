/*
 * Turns a table that describes a context menu, one row per entry, into a tree of
 * FenraTraContextMenuItem objects, and reads related data from the same rows. BuildContextMenu
 * walks the rows in order and keeps a stack of the collections being filled, so submenu and
 * endsubmenu rows open and close nesting levels; it can also register keyboard shortcuts as
 * command bindings on a control it is given. ReadMenuItemCallbackDependencies maps callback and
 * user-exit names to the column dependencies attached to those fields. FindContextMenuItem
 * searches a built tree by callback, and the remaining helpers merge, flatten or fill XPlm
 * documents.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.ContextMenue
{
    /// <summary>
    /// Holds only static methods and keeps no state between calls; the only side effect outside the
    /// returned values is the command bindings BuildContextMenu adds to parentControl.
    /// </summary>
    public class MenuCallHelper
    {
        /// <summary>
        /// Maps a callback key to the column dependency values found on that field's attributes.
        /// Callback uses its whole value as key; PreActionUserExit and PostActionUserExit are only
        /// read when the value contains '@', and their key is the text after the first '@' up to
        /// any next one, e.g. "lib@Check" gives "Check". Fields without dependencies add nothing,
        /// and a key is added only once.
        /// </summary>
        public static Dictionary<string, List<string>> ReadMenuItemCallbackDependencies(ITable contextMenuDescription)
        {
            Dictionary<string, List<string>> dependencyCallbackDictionary = new Dictionary<string, List<string>>();

            foreach (IFieldCollection fieldCollection in contextMenuDescription.FieldCollectionTable)
            {                
                // Rows are visited in table order and, within a row, pre-action, callback, then
                // post-action, so the first of these to yield a non-empty list for a key wins and
                // later duplicates are ignored.
                IField dependencyCallback = fieldCollection.getItemByName("PreActionUserExit");                
                if (dependencyCallback != null && !string.IsNullOrWhiteSpace(dependencyCallback.StringValue) &&
                    dependencyCallback.StringValue.Contains("@"))
                {
                    List<string> dependencyCallbackList = ReadMenuItemCallbackDependenciesField(dependencyCallback);
                    if(!dependencyCallbackDictionary.ContainsKey(dependencyCallback.StringValue.Split('@')[1]) && dependencyCallbackList.Count > 0)
                        dependencyCallbackDictionary.Add(dependencyCallback.StringValue.Split('@')[1], dependencyCallbackList);
                }
                
                dependencyCallback = fieldCollection.getItemByName("Callback");                
                if (dependencyCallback != null && !string.IsNullOrWhiteSpace(dependencyCallback.StringValue))
                {
                    List<string> dependencyCallbackList = ReadMenuItemCallbackDependenciesField(dependencyCallback);
                    if (!dependencyCallbackDictionary.ContainsKey(dependencyCallback.StringValue) && dependencyCallbackList.Count > 0)
                        dependencyCallbackDictionary.Add(dependencyCallback.StringValue, dependencyCallbackList);
                }
                
                dependencyCallback = fieldCollection.getItemByName("PostActionUserExit");
                if (dependencyCallback != null && !string.IsNullOrWhiteSpace(dependencyCallback.StringValue) &&
                    dependencyCallback.StringValue.Contains("@"))
                {
                    List<string> dependencyCallbackList = ReadMenuItemCallbackDependenciesField(dependencyCallback);
                    if (!dependencyCallbackDictionary.ContainsKey(dependencyCallback.StringValue.Split('@')[1]) && dependencyCallbackList.Count > 0)
                        dependencyCallbackDictionary.Add(dependencyCallback.StringValue.Split('@')[1], dependencyCallbackList);
                }
            }

            return dependencyCallbackDictionary;
        }

        /// <summary>
        /// Collects, in attribute order, the StringValue of every attribute whose name contains
        /// "columndependency" in any case, e.g. ColumnDependency1 and ColumnDependency2. A null
        /// field or one without attributes yields an empty list, which the caller treats as nothing
        /// to add.
        /// </summary>
        private static List<string> ReadMenuItemCallbackDependenciesField(IField dependencyCallback)
        {
            List<string> callbackDependencyList = new List<string>();
            if (dependencyCallback == null)
                return callbackDependencyList;
            if (dependencyCallback.Attributes == null)
                return callbackDependencyList;

            foreach (IField item in dependencyCallback.Attributes)
            {
                if (item.Name.ToLower().Contains("columndependency"))
                {
                    callbackDependencyList.Add(item.StringValue);
                }
            }
            return callbackDependencyList;
        }
        
        /// <summary>
        /// The stack always has at its top the collection that new entries go into, starting with
        /// the returned root. Rows must balance: an endsubmenu with only the root left pops it, and
        /// the next Peek or Pop throws InvalidOperationException, while a submenu that is never
        /// closed keeps receiving every later row. When handler is not null, parentControl gets a
        /// binding for each item with a usable hotkey, so it must not be null then.
        /// </summary>
        public static ObservableCollection<FenraTraContextMenuItem> BuildContextMenu(ITable contextMenuDescription, 
                                                                                 FrameworkElement parentControl, 
                                                                                 ExecutedRoutedEventHandler handler)
        {
            ObservableCollection<FenraTraContextMenuItem> rootContextMenu = new ObservableCollection<FenraTraContextMenuItem>();
            Stack stk = new Stack();
            stk.Push(rootContextMenu);

            foreach (IFieldCollection item in contextMenuDescription.FieldCollectionTable)
            {   
                // A new item is created for every row, including endsubmenu rows, where it is
                // dropped without being added anywhere.
                FenraTraContextMenuItem contextMenu = new FenraTraContextMenuItem();
                contextMenu.Text = new TextBlock { Text = item.getItemByName2("Text") };
                
                string iconPath = item.getItemByName2("Icon");
                if (!string.IsNullOrEmpty(iconPath))
                {
                    string imageFilePath;
                    imageFilePath = iconPath;
                    // A path that is not an existing file is looked up under graphics in the
                    // XPlmRootDir folder when that variable is set, e.g. open.png with XPlmRootDir
                    // C:\Plm gives C:\Plm\graphics\open.png; otherwise the text is used as it
                    // stands.
                    if (!System.IO.File.Exists(iconPath))
                    {
                        string dir = Environment.GetEnvironmentVariable("XPlmRootDir");
                        if ((dir != null) && (dir.Length > 0))
                            imageFilePath = System.IO.Path.Combine(dir, @"graphics\" + iconPath);
                    }                    

                    Uri uriResult;

                    // RelativeOrAbsolute accepts relative text too; text that is not a valid URI
                    // leaves IconUrl unset.
                    if (Uri.TryCreate(imageFilePath, UriKind.RelativeOrAbsolute, out uriResult))
                       contextMenu.IconUrl = uriResult;                    
                }
                
                // Compared in lower case, so SubMenu and SUBMENU both open a submenu; any value
                // not matched below, including unknown ones, is built as a command item.
                string type = item.getItemByName2("Type").ToLower();

                switch (type)
                {
                    // The submenu entry is added to the current level first, then its SubItems
                    // become the target for the rows that follow until the matching endsubmenu.
                    case "submenu":
                        {                            
                            ((ObservableCollection<FenraTraContextMenuItem>)stk.Peek()).Add(contextMenu);

                            stk.Push(contextMenu.SubItems);
                            break;
                        }
                    case "endsubmenu":
                        {                            
                            stk.Pop();
                            break;
                        }
                    case "separator":
                        {
                            contextMenu.IsSeparator = true;                            
                            ((ObservableCollection<FenraTraContextMenuItem>)stk.Peek()).Add(contextMenu);
                            break;
                        }
                    default: //For now everything else is a menu item
                        {
                            // callbackField is kept apart because fieldItem is reused below and
                            // the conditions step needs the Callback field's attributes. Callback,
                            // PreActionUserExit and PostActionUserExit are each copied only when
                            // present, with Destination taken from that field's attributes.
                            IField callbackField = item.getItemByName("Callback");
                            IField fieldItem = callbackField;
                            if (fieldItem != null)
                            {
                                contextMenu.Callback = fieldItem.StringValue;
                                if (fieldItem.Attributes != null)
                                {
                                    contextMenu.InvokeDestination = fieldItem.Attributes.getItemByName2("Destination");
                                }
                            }

                            fieldItem = item.getItemByName("PreActionUserExit");
                            if (fieldItem != null)
                            {
                                contextMenu.PreActionUserExit = fieldItem.StringValue;
                                if (fieldItem.Attributes != null)
                                {
                                    contextMenu.PreActionUserExitDestination = fieldItem.Attributes.getItemByName2("Destination");
                                }
                                
                            }
                            fieldItem = item.getItemByName("PostActionUserExit");
                            if (fieldItem != null)
                            {
                                contextMenu.PostActionUserExit = fieldItem.StringValue;
                                if (fieldItem.Attributes != null)
                                {
                                    contextMenu.PostActionUserExitDestination = fieldItem.Attributes.getItemByName2("Destination");
                                }
                            }

                            contextMenu.ScriptEngine = item.getItemByName2("ScriptEngine");
                            contextMenu.CallbackType = item.getItemByName2("CallbackType");
                            contextMenu.InnerCallback = item.getItemByName2("InnerCallback");
                            contextMenu.InterfaceType = item.getItemByName2("InterfaceType");

                            // OKCancleDialog counts as set for true or 1 in any case. The XML
                            // configuration files are then read again for this item, and the
                            // message named by the Resource attribute is looked up; without
                            // attributes the lookup receives null.
                            if (item.getItemByName2("OKCancleDialog").ToLower() == "true" || item.getItemByName2("OKCancleDialog").ToLower() == "1")
                            {
                                contextMenu.HasOKCancelDialog = true;

                                CXPlmUtilities utilities = new CXPlmUtilities();
                                utilities.ReadXmlConfigurationFiles();                                 
                                contextMenu.OKCancelDialogResource = utilities.GetMessage(item.getItemByName("OKCancleDialog").Attributes?.getItemByName2("Resource"));
                            }

                            fieldItem = item.getItemByName("CallbackParameter");
                            if (fieldItem != null)
                            {
                                contextMenu.CallbackParameter = fieldItem.StringValue;
                            }

                            // A blank value leaves ShowSplashScreen as it was; otherwise only true
                            // or 1 after trimming gives true, e.g. " TRUE " is true and "yes" is
                            // false.
                            string attributeValue = item.getItemByName2("ShowSplashScreen").Trim().ToLower();
                            if (!string.IsNullOrWhiteSpace(attributeValue))
                            {
                                contextMenu.ShowSplashScreen = attributeValue == "true" || attributeValue == "1";
                            }


                            // A hotkey is set up only when the Hotkey field has attributes and a
                            // non-blank value and a handler was given. Key and modifier names are
                            // parsed ignoring case with Enum.Parse, which throws ArgumentException
                            // for a name that is not a member, so one bad entry ends the whole
                            // build.
                            fieldItem = item.getItemByName("Hotkey");
                            if (fieldItem != null && handler != null)
                            {
                                ModifierKeys modifierkey = ModifierKeys.None;
                                string modifierkeyUI = string.Empty;
                                string hotkeyFetched = fieldItem.StringValue;
                                if (fieldItem.Attributes != null)
                                {
                                    // The hotkey object exists as soon as attributes are present,
                                    // even when the value is blank and nothing is filled into it.
                                    contextMenu.Hotkey = new FenraTraHotkey();
                                    if (!string.IsNullOrWhiteSpace(hotkeyFetched))
                                    {
                                        contextMenu.Hotkey.Hotkey = (Key)Enum.Parse(typeof(Key), hotkeyFetched, true);
                                        foreach (IField hotkeyItem in fieldItem.Attributes)
                                        {
                                            // Any attribute whose name contains modifierkey
                                            // counts, e.g. ModifierKey1 and ModifierKey2; a
                                            // repeated modifier is kept once.
                                            if (hotkeyItem.Name.ToLower().Contains("modifierkey"))
                                            {
                                                ModifierKeys keyitem = (ModifierKeys)Enum.Parse(typeof(ModifierKeys), hotkeyItem.StringValue, true);
                                                if (!contextMenu.Hotkey.Modifiers.Contains(keyitem))
                                                    contextMenu.Hotkey.Modifiers.Add(keyitem);
                                            }
                                        }
                                        // The command carries CallbackType as its text and
                                        // Callback as its name.
                                        contextMenu.Command = new RoutedUICommand(contextMenu.CallbackType, contextMenu.Callback, typeof(ContextMenu));
                                        // counter places a plus between labels but not after the
                                        // last: Control then Shift gives CTRL+SHIFT and
                                        // modifierkey Control | Shift, so with key text s the menu
                                        // text gets "  [CTRL+SHIFT+s]" appended, the key shown as
                                        // written in the table.
                                        Int32 counter = 1;
                                        foreach (ModifierKeys keyitem in contextMenu.Hotkey.Modifiers)
                                        {                                            
                                            modifierkey = modifierkey | keyitem;
                                            switch (keyitem.ToString().ToLower())
                                            {
                                                case "control":
                                                    {
                                                        modifierkeyUI += "CTRL";
                                                        break;
                                                    }
                                                case "alt":
                                                    {
                                                        modifierkeyUI += "ALT";
                                                        break;
                                                    }
                                                case "shift":
                                                    {
                                                        modifierkeyUI += "SHIFT";
                                                        break;
                                                    }
                                                case "windows":
                                                    {
                                                        modifierkeyUI += "WND";
                                                        break;
                                                    }
                                                default:
                                                    break;
                                            }
                                            if (counter < contextMenu.Hotkey.Modifiers.Count)
                                                modifierkeyUI += "+";
                                            counter++;
                                        }
                                        //Add hotkey string to menu entry
                                        contextMenu.Text.Inlines.Add(new Run("  [" + modifierkeyUI + "+" + hotkeyFetched +"]") { FontSize = 10 });
                                        contextMenu.Command.InputGestures.Add(new KeyGesture(contextMenu.Hotkey.Hotkey, modifierkey));                                        
                                        // With the gesture on the command and the binding on
                                        // parentControl, pressing the keys runs handler whenever
                                        // keyboard input is routed through parentControl, even
                                        // with the menu closed.
                                        parentControl.CommandBindings.Add(new CommandBinding(contextMenu.Command,handler));
                                    }
                                }
                            }

                            //Add callback conditions if any                            
                            List<ConditionItem> conditions = new List<ConditionItem>();
                            // Attributes whose name contains CONDITION in any case are matched
                            // exactly, with case, against the ConditionType names, and values
                            // matching none are dropped. Without a callback or attributes,
                            // CallbackConditions is not assigned at all.
                            if (!string.IsNullOrWhiteSpace(contextMenu.Callback) && callbackField.Attributes != null)
                            {
                                foreach (CField condition in callbackField.Attributes)
                                {
                                    if (condition.Name.ToUpper().Contains("CONDITION"))
                                    {
                                        string conditionItem = condition.Value as string;
                                        foreach (ConditionType ct in Enum.GetValues(typeof(ConditionType)))
                                        {
                                            if (ct.ToString() == conditionItem)
                                            {
                                                conditions.Add(new ConditionItem(ct));                                                
                                            }
                                        }                                        
                                    }
                                }
                                contextMenu.CallbackConditions = conditions;
                            }

                            ((ObservableCollection<FenraTraContextMenuItem>)stk.Peek()).Add(contextMenu);
                            break;
                        }
                }

            }
            return rootContextMenu;
        }
        
        /// <summary>
        /// Searches CMI and its descendants depth first for an item whose callback name and type
        /// both equal the given strings exactly. A match is written to destinationCMI and its own
        /// sub-items are skipped, but siblings and later branches are still searched, so the last
        /// match in that order wins. With no match, destinationCMI keeps the value the caller
        /// passed in.
        /// </summary>
        public static void FindContextMenuItem(FenraTraContextMenuItem CMI, ref FenraTraContextMenuItem destinationCMI,
                                               string callBackName, string callBackType)
        {
            if (CMI.Callback == callBackName && CMI.CallbackType == callBackType)
            {
                destinationCMI = CMI;
                return;
            }

            foreach (FenraTraContextMenuItem cursor in CMI.SubItems)
            {
                FindContextMenuItem(cursor, ref destinationCMI, callBackName, callBackType);
            }
        }


        /// <summary>
        /// Makes the document the input of a callback: its parameter list becomes a copy of the dialog's configuration
        /// (attributes transaction and source, Options, ...) with the document's own fields and structures over it and
        /// the field InvokerTag (SAVEPREVIEW, WORKSPACE, ...); its children (the documents acted on) stay.
        /// </summary>
        public static IXPlmDocument BuildGenericInputDocument(IParameterList config, IXPlmDocument document, string invokerTag)
        {
            // A null document is replaced by a new one, so callers must use the return value
            // rather than their argument.
            if (document == null)
                document = new CXPlmDocumentClass();
            // Without a config, generic starts as a new parameter list.
            IParameterList generic = config?.clone() ?? new CParameterListClass();
            IParameterList own = document.ParameterList;
            if (own != null)
            {
                generic.FieldCollection.Update(own.FieldCollection);
                foreach (IStructure structure in own.StructureCollection)
                {
                    // A document structure replaces any config structure of the same name.
                    generic.StructureCollection.RemoveByName(structure.Name);
                    generic.StructureCollection.Add(structure);
                }
                foreach (ITable table in own.TableCollection)
                {
                    // Tables work the other way round: a config table of the same name is kept and
                    // the document's table is skipped.
                    if (generic.getTable(table.Name) == null)
                        generic.TableCollection.Add(table);
                }
            }
            generic.FieldCollection.Update2(new CFieldClass { Name = "InvokerTag", Value = invokerTag });
            document.ParameterList = generic;
            // Existing children are left in place; only a missing collection is replaced by a new
            // one.
            if (document.Children == null)
                document.Children = new CXPlmDocumentCollectionClass();
            return document;
        }

        /// <summary>
        /// Adds every descendant of childdocuments, not only its direct children, to
        /// rootdoc.Children as one flat list in depth-first order: for children B (which has child
        /// C) and D, rootdoc gets B, C, D. rootdoc.Children is only created when there is at least
        /// one child to add.
        /// </summary>
        public static void GrubChildDocs(IXPlmDocument rootdoc, IXPlmDocument childdocuments)
        {
            if (childdocuments != null && childdocuments.Children != null)
            {
                foreach (CXPlmDocument doc in childdocuments.Children)
                {
                    if (rootdoc.Children == null)
                        rootdoc.Children = new CXPlmDocumentCollection();
                    rootdoc.Children.Add(doc);
                    GrubChildDocs(rootdoc, doc);
                }
            }
        }
        /// <summary>
        /// Copies the public instance properties of any object into fields of a new document's
        /// parameter list, each named after the property and holding its current value.
        /// GetProperties returns them in no guaranteed order, a null object throws
        /// NullReferenceException, and an indexed property makes GetValue throw
        /// TargetParameterCountException.
        /// </summary>
        public static IXPlmDocument ReadPublicWerteTypen(Object netOBJ)
        {
            CXPlmDocument rootdoc = new CXPlmDocument();
            rootdoc.ParameterList = new CParameterList();
            IXPlmDocument returnValue = rootdoc;
             

            foreach (var item in netOBJ.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {                
                returnValue.ParameterList.FieldCollection.AddField(item.Name, item.GetValue(netOBJ));
            }
            return returnValue;
        }
    }
}
