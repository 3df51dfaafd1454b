/*
 * MainDialog builds its window from the input configuration: the title and size are read first,
 * then a presenter is picked from the dialog mode. A DockPanel places the button bar on top, with
 * the presenter below it. Each bar item keeps the name of a presenter method and calls it by
 * reflection when clicked. Toggle buttons and combo boxes are also listed on the presenter, so the
 * presenter can read them. ShowModal and OnClosed share the isClosed flag. The user profile is
 * applied when the window loads and saved when it closes, but only in UserProfileMode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using com.fenratra.BelteDor.UserControls;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    /// <summary>
    /// The window that Dialog.invokeDialog opens: a bar of buttons over the presenter of the dialog mode
    /// (save preview, workspace or multi view). Configuration (pInput.ParameterList): fields Title, DialogWidth,
    /// DialogHeight, ParentWNDHandle; Options fields AutoOK, WindowBinding; table RibbonItems, one row per item
    /// with Type (Button, RadioButton, ToggleButton, ComboBox), Caption, Callback (a public method of the
    /// presenter taking (object, RoutedEventArgs) or (object, EventArgs)), IsChecked, Items (the table of the
    /// combo box's rows with Id and Caption), SelectedId; every field of a row is kept in the item's Tag, which
    /// the save preview writes back to pOutput. Without RibbonItems the bar offers the presenter's methods named
    /// *_Click_&lt;transaction&gt; (else all its *_Click_* methods). Cancel (and closing) leaves DialogResult false.
    /// </summary>
    public class MainDialog : CommonWND
    {
        private readonly Core core;
        /// <summary>
        /// Null when pInput is null; reads go through ?. except in BindToOwner, which reaches
        /// config only after a parse that needs it non-null.
        /// </summary>
        private readonly IParameterList config;

        /// <summary>
        /// Set once the window has closed and never reset; ShowDialog cannot be called on a window
        /// that is already closed, so ShowModal checks this first.
        /// </summary>
        private bool isClosed;

        public MainDialogPresenter TreePresenter { get; }
        public bool AutoOK { get; }

        public MainDialog(Core core, IXPlmDocument pInput, IXPlmDocument pOutput, DialogMode mode)
        {
            this.core = core;
            this.config = pInput?.ParameterList;
            string options = core.CDTNames.StructureName_Options;

            Title = config?.FieldCollection?.getItemByName2("Title");
            if (string.IsNullOrWhiteSpace(Title))
                Title = config?.Attributes?.getItemByName2("transaction");
            // Parsed with the current culture; "1200" gives 1200, while a missing or unparsable
            // value gives 1000 (700 for the height).
            Width = double.TryParse(config?.FieldCollection?.getItemByName2("DialogWidth"), out double w) ? w : 1000;
            Height = double.TryParse(config?.FieldCollection?.getItemByName2("DialogHeight"), out double h) ? h : 700;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            // True only for a value bool.TryParse accepts as true, such as "true" or "True"; "1"
            // gives false.
            AutoOK = bool.TryParse(config?.getFieldFromStructureCollection("AutoOK", options)?.StringValue, out bool autoOK) && autoOK;

            switch (mode)
            {
                case DialogMode.WorkSpace:
                    TreePresenter = new WorkSpacePresenter(core, pInput, pOutput);
                    break;
                case DialogMode.MultiView:
                    TreePresenter = new MultiViewPresenter(core, pInput, pOutput);
                    break;
                // Any mode other than WorkSpace and MultiView gets the save preview presenter.
                default:
                    TreePresenter = new SavePreviewPresenter(core, pInput, pOutput);
                    break;
            }
            // The lists must exist before BuildRibbon, because CreateRibbonItem adds toggle
            // buttons and combo boxes to them.
            TreePresenter.RibbonToggleButtons = new List<ToggleButton>();
            TreePresenter.RibbonComboboxes = new List<ComboBox>();

            DockPanel root = new DockPanel();
            WrapPanel bar = new WrapPanel { Margin = new Thickness(5) };
            DockPanel.SetDock(bar, Dock.Top);
            root.Children.Add(bar);
            // As the last child of the DockPanel, the presenter fills the space left below the
            // bar.
            root.Children.Add(TreePresenter);
            Content = root;

            // The bar is built before InitControl, so the ribbon lists are already filled when the
            // presenter initializes.
            BuildRibbon(bar);
            TreePresenter.InitControl();

            BindToOwner(config, options);
            Loaded += (s, e) => { if (core.UserProfileMode) BelteDor.UserProfile.UserProfile.WND_Apply_UserProfile(this, core.UserProfileFileName); };
            Closing += (s, e) => { if (core.UserProfileMode) BelteDor.UserProfile.UserProfile.WND_Save_UserProfile(this, core.UserProfileFileName); };
        }

        /// <summary>Shows the dialog modally; a dialog that its presenter already confirmed and closed (AutoOK) counts as confirmed.</summary>
        internal bool? ShowModal()
        {
            return isClosed ? true : ShowDialog();
        }

        protected override void OnClosed(EventArgs e)
        {
            isClosed = true;
            base.OnClosed(e);
        }

        private void BuildRibbon(Panel bar)
        {
            ITable items = config?.getTable("RibbonItems");
            // A RibbonItems table with no rows still skips the reflection fallback, which leaves
            // only Cancel in the bar.
            if (items?.FieldCollectionTable != null)
            {
                foreach (IFieldCollection row in items.FieldCollectionTable)
                    bar.Children.Add(CreateRibbonItem(row));
            }
            else
            {
                // For transaction "save" the suffix is "_Click_SAVE", so a method
                // SaveButton_Click_SAVE matches; without the attribute the suffix is "_Click_",
                // which any name ending in it matches.
                string suffix = "_Click_" + (config?.Attributes?.getItemByName2("transaction") ?? "").ToUpper();
                List<MethodInfo> callbacks = TreePresenter.GetType().GetMethods().Where(m => m.Name.EndsWith(suffix) && m.GetParameters().Length == 2).ToList();
                if (callbacks.Count == 0)
                    callbacks = TreePresenter.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly).Where(m => m.Name.Contains("_Click_") && m.GetParameters().Length == 2).ToList();
                foreach (MethodInfo method in callbacks)
                {
                    // "SaveRadioButton_Click_SAVE" gives caption "Save" and type RadioButton;
                    // "RefreshButton_Click_X" gives "Refresh" and type Button.
                    string caption = method.Name.Substring(0, method.Name.IndexOf("_Click_")).Replace("RadioButton", "").Replace("Button", "");
                    bar.Children.Add(CreateRibbonItem(RibbonRow(method.Name.Contains("RadioButton") ? "RadioButton" : "Button", caption, method.Name)));
                }
            }
            Button cancel = new Button { Content = "Cancel", IsCancel = true, Margin = new Thickness(2), MinWidth = 70, Style = TryFindResource("FenraTraButton_WHITE") as Style };
            // While the window is shown modally, setting DialogResult closes it with false;
            // otherwise DialogResult cannot be set, so the window is just closed.
            cancel.Click += (s, e) => { if (ComponentDispatcher.IsThreadModal) DialogResult = false; else Close(); };
            bar.Children.Add(cancel);
        }

        private static IFieldCollection RibbonRow(string type, string caption, string callback)
        {
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("Type", type);
            row.AddField("Caption", caption);
            row.AddField("Callback", callback);
            return row;
        }

        private FrameworkElement CreateRibbonItem(IFieldCollection row)
        {
            // Every field of the row becomes a Tag entry; two fields with the same name make
            // ToDictionary throw.
            Dictionary<string, string> tag = row.ToDictionary(f => f.Name, f => f.StringValue);
            string caption = row.getItemByName2("Caption");
            string callback = row.getItemByName2("Callback");
            Thickness margin = new Thickness(2);
            // Types compare without regard to case, and an unknown type becomes a plain button.
            switch (row.getItemByName2("Type").ToLower())
            {
                case "togglebutton":
                    // "true" in any case, or "1", starts the toggle checked.
                    ToggleButton toggle = new ToggleButton { Content = caption, Tag = tag, Margin = margin, IsChecked = row.getItemByName2("IsChecked").ToLower() == "true" || row.getItemByName2("IsChecked") == "1" };
                    toggle.Click += (s, e) => RunCallback(callback, s, e);
                    TreePresenter.RibbonToggleButtons.Add(toggle);
                    return toggle;
                case "radiobutton":
                    // All radio buttons share one group, so only one can be checked across the
                    // whole bar.
                    RadioButton radio = new RadioButton { Content = caption, Tag = tag, Margin = margin, GroupName = "Ribbon", VerticalAlignment = VerticalAlignment.Center };
                    radio.Click += (s, e) => RunCallback(callback, s, e);
                    return radio;
                case "combobox":
                    ComboBox combo = new ComboBox { Tag = tag, Margin = margin, MinWidth = 120, ToolTip = caption };
                    ITable entries = config?.getTable(row.getItemByName2("Items"));
                    if (entries?.FieldCollectionTable != null)
                    {
                        foreach (IFieldCollection entry in entries.FieldCollectionTable)
                        {
                            // Each entry's Tag starts as a copy of the row's Tag, and the entry's
                            // fields override keys of the same name, such as Caption.
                            Dictionary<string, string> entryTag = new Dictionary<string, string>(tag);
                            foreach (IField f in entry)
                                entryTag[f.Name] = f.StringValue;
                            ComboBoxItem item = new ComboBoxItem { Content = entry.getItemByName2("Caption"), Tag = entryTag };
                            combo.Items.Add(item);
                            // Ids match by plain string equality; if several entries match, the
                            // last one stays selected, and with no match the first item is chosen
                            // below.
                            if (entry.getItemByName2("Id") == row.getItemByName2("SelectedId"))
                                combo.SelectedItem = item;
                        }
                    }
                    if (combo.SelectedItem == null && combo.Items.Count > 0)
                        combo.SelectedIndex = 0;
                    // Attached after the initial selection, so picking the starting item does not
                    // run the callback.
                    combo.SelectionChanged += (s, e) => RunCallback(callback, s, e);
                    // Only combo boxes with at least one item are handed to the presenter.
                    if (combo.Items.Count > 0)
                        TreePresenter.RibbonComboboxes.Add(combo);
                    return combo;
                default:
                    Button button = new Button { Content = caption, Tag = tag, Margin = margin, MinWidth = 70, Style = TryFindResource("FenraTraButton_BLUE") as Style };
                    button.Click += (s, e) => RunCallback(callback, s, e);
                    return button;
            }
        }

        /// <summary>Calls the presenter's public method of that name with (sender, e).</summary>
        private void RunCallback(string callback, object sender, EventArgs e)
        {
            if (string.IsNullOrWhiteSpace(callback))
                return;
            // A method taking (object, RoutedEventArgs) is preferred over one taking (object,
            // EventArgs).
            MethodInfo method = TreePresenter.GetType().GetMethod(callback, new[] { typeof(object), typeof(RoutedEventArgs) })
                                ?? TreePresenter.GetType().GetMethod(callback, new[] { typeof(object), typeof(EventArgs) });
            if (method == null)
            {
                core.Log?.WriteError("MainDialog - Callback '" + callback + "' not found in " + TreePresenter.GetType().Name + ".");
                return;
            }
            // Exceptions thrown by the callback arrive wrapped in a TargetInvocationException.
            method.Invoke(TreePresenter, new object[] { sender, e });
        }

        private void BindToOwner(IParameterList config, string options)
        {
            if (!bool.TryParse(config?.getFieldFromStructureCollection("WindowBinding", options)?.StringValue, out bool bind) || !bind)
                return;
            // A handle such as "132456" is used as given; a zero or unparsable value falls back to
            // the window handle Dialog captured at invocation.
            IntPtr owner = long.TryParse(config.FieldCollection.getItemByName2("ParentWNDHandle"), out long handle) && handle != 0 ? new IntPtr(handle) : core.InvocatorWNDHandle;
            // With no handle at all, the window stays unowned.
            if (owner != IntPtr.Zero)
                new WindowInteropHelper(this).Owner = owner;
        }
    }
}
