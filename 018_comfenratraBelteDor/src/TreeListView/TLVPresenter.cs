/*
 * Builds and drives a Telerik RadTreeListView from the configuration parameter list held by
 * TLVModel. The constructor reads grid options, global hide filters, check instructions and the
 * highlight styles. InitTLVPresenter then creates one grid column per row of the "Columns" table
 * and applies the hide filters that are already active, so the two must run in that order. After
 * setup, the public methods reload row data from documents and set the per-row WorkspaceModified
 * check flags across the row tree. They also expand rows by criteria, clear and restrict column
 * filters, and run lambdas over selected rows. Throughout, the presenter shares TLVModel's
 * FlatContent (document to RowData) and ColumnDataList (column order) with the rows.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using com.fenratra.BelteDor.ContextMenue;
using com.fenratra.BelteDor.TreeFilter;
using com.fenratra.BelteDor.Tools;
using XPlmComDataTypes;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.BelteDor.UserProfile;
using com.fenratra.BelteDor.Progressbar;

namespace com.fenratra.BelteDor.TreeListView
{
    #region TLVPRESENTER

    /// <summary>
    /// Holds no data of its own beyond configuration-derived settings; the grid (TLVUC) and the
    /// model (TLVModel) are passed in and mutated. The constructor must run before
    /// InitTLVPresenter, because column creation looks up base styles in TLVstyles, which is only
    /// loaded by LoadStyles at the end of construction.
    /// </summary>
    public class TLVPresenter
    {
        #region Fields

        /// <summary>
        /// Model shared with the rows. This presenter fills its GlobalHideFilters,
        /// CheckInstructions, ColumnDataList and ColumnFilterImageCollection, sets its Enable* and
        /// IsTreeListMode flags, and reads Config, Rows and FlatContent.
        /// </summary>
        private TLVModel TLVModel { get; set; }
        /// <summary>
        /// The columns table that SetColumns last read from the configuration, kept after column
        /// creation; null when the configuration or the table is missing.
        /// </summary>
        private ITable ColumnsConfiguration { get; set; }
        /// <summary>
        /// Copy of the AlternationCount option as applied to the grid; it stays 0 when the option
        /// is missing, empty or not an integer.
        /// </summary>
        internal int ConfigAlternationCount { get; set; } = 0;
        /// <summary>
        /// Copy of the alternate row brush applied to the grid; SetXMLConfig falls back to
        /// WhiteSmoke when an options structure exists but gives no usable color, and leaves it
        /// null when there are no options at all.
        /// </summary>
        internal Brush ConfigAlternationBackground { get; set; } = null;

        private ResourceDictionary TLVstylesLight { get; set; }
        private ResourceDictionary FenraTraStyles { get; set; }
        /// <summary>
        /// Loaded from the FenraTraRadGridView XAML in LoadStyles; SetColumns resolves its header
        /// and cell base styles by key from this dictionary, so those keys must exist in that XAML.
        /// </summary>
        public ResourceDictionary TLVstyles { get; set; }
        private StyleSelector FileAccessStyle { get; set; }

        public Core DCore { get; set; }
        public Telerik.Windows.Controls.RadTreeListView TLVUC { get; set; }
        /// <summary>
        /// Fields of the options structure from the configuration; null when the configuration or
        /// the options structure is missing, in which case SetXMLConfig skips every grid setting
        /// and SetTreeListMode keeps its default.
        /// </summary>
        public IFieldCollection OptionsCollection { get; set; }
        /// <summary>
        /// Row styles built by ReadRowHighlightStyles; the constructor sets an empty list first so
        /// the property is non-null even when row highlighting is disabled and the reader returns
        /// early.
        /// </summary>
        public List<RowHighlightStyleDescription> RowHighlightStyles { get; set; }
        /// <summary>
        /// Stays null unless cell highlighting is enabled and the CellHighlightConditions table
        /// exists; SetColumns queries it with a null-conditional, so null simply means no column
        /// gets a highlight selector.
        /// </summary>
        public List<CellHighlightStyleCondition> CellHighlightConditions { get; set; }
        /// <summary>
        /// Set by InitTLVPresenter; CollectColumnDependencies reads its
        /// MenuItemCallbackDependencies, so refreshes that pass callback names must happen after
        /// initialization.
        /// </summary>
        public MenuCall MenuCallbacks { get; set; }
        /// <summary>
        /// Optional progress display; every use goes through a null-conditional call, so refresh
        /// and flag methods also work without a status bar.
        /// </summary>
        public FenraTraStatusBar Statusbar { get; set; }

        /// <summary>
        /// True only when the ScrollMode option is "mixed"; it makes the vertical scrollbar
        /// handlers hide and restore columns around a drag.
        /// </summary>
        private bool IsScrollMixed { get; set; }
        public ScrollBar VerticalScrollBar { get; set; }
        public ScrollBar HorizontalScrollBar { get; set; }
        /// <summary>
        /// Columns hidden by the last vertical scrollbar press; the release handler makes exactly
        /// these visible again.
        /// </summary>
        private List<Telerik.Windows.Controls.GridViewColumn> MixedScrollModeCache { get; set; }

        #endregion Fields

        /// <summary>
        /// In mixed scroll mode, pressing the vertical scrollbar hides every visible column that is
        /// not frozen, so only frozen columns remain while the grid scrolls in RealTime mode. The
        /// cache is replaced on every press, even outside mixed mode, so a release after a
        /// non-mixed press restores nothing. Columns that were already hidden are not cached and so
        /// stay hidden after release.
        /// </summary>
        public void VerticalScrollBar_PreviewMouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            MixedScrollModeCache = new List<Telerik.Windows.Controls.GridViewColumn>();
            if (IsScrollMixed)
            {
                foreach (Telerik.Windows.Controls.GridViewColumn col in TLVUC.Columns)
                {
                    if (!col.IsFrozen && col.IsVisible)
                    {
                        col.IsVisible = false;
                        MixedScrollModeCache.Add(col);
                    }
                }
            }
        }

        /// <summary>
        /// Reverses the press handler by making the cached columns visible again; the cache is not
        /// cleared here, but the next press replaces it before anything else reads it.
        /// </summary>
        public void VerticalScrollBar_PreviewMouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (IsScrollMixed && MixedScrollModeCache != null)
            {
                foreach (Telerik.Windows.Controls.GridViewColumn col in MixedScrollModeCache)
                {
                    col.IsVisible = true;
                }
            }
        }
        /// <summary>
        /// Ends text input when the user scrolls sideways: if the keyboard focus is on a TextBox,
        /// focus is cleared. The check compares the exact runtime type name, so a control derived
        /// from TextBox does not match and keeps focus.
        /// </summary>
        public void HorizontalScrollBar_Scroll(object sender, System.Windows.Controls.Primitives.ScrollEventArgs e)
        {
            var focusedElement = Keyboard.FocusedElement;
            if (focusedElement != null && focusedElement.GetType().ToString() == "System.Windows.Controls.TextBox")
            {
                Keyboard.ClearFocus();
            }
        }
        /// <summary>
        /// Stores the model, grid and core, then reads the options structure before SetXMLConfig
        /// because SetXMLConfig reads OptionsCollection. SetXMLConfig must also precede LoadStyles,
        /// because it sets the EnableRowHighliteStyles and EnableCellHighliteStyles flags that the
        /// style readers check before doing anything.
        /// </summary>
        public TLVPresenter(TLVModel tlvmodel, ref RadTreeListView tlvuc, Core dcore)
        {
            TLVModel = tlvmodel;
            TLVUC = tlvuc;
            DCore = dcore;

            // With no configuration the null-conditional yields null, OptionsCollection stays
            // null, and all option-driven grid settings keep their control defaults.
            IStructure OptionStructure = TLVModel.Config?.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Options);
            if (OptionStructure != null)
            {
                OptionsCollection = OptionStructure.FieldCollection;
            }

            SetXMLConfig();

            TLVstyles = new ResourceDictionary();
            TLVstylesLight = new ResourceDictionary();
            FenraTraStyles = new ResourceDictionary();
            RowHighlightStyles = new List<RowHighlightStyleDescription>();


            // Runs after the dictionaries are created because LoadStyles assigns their Source and
            // fills RowHighlightStyles and CellHighlightConditions.
            LoadStyles();
        }

        /// <summary>
        /// Second initialization step, to be called once after construction: it stores the menu
        /// callbacks, creates the grid columns from the "Columns" table, and then adds a filter
        /// descriptor for each global hide filter whose configuration marked it as activated.
        /// Exceptions are passed on to the caller.
        /// </summary>
        public void InitTLVPresenter(MenuCall menucall)
        {
            try
            {
                MenuCallbacks = menucall;
                //***** Create Columns ****************************************
                SetColumns("Columns");

                //***** Enable visibility on consecellrence GlobalHideFilters ****

                foreach (KeyValuePair<string, GlobalHideFilter> pair in TLVModel.GlobalHideFilters)
                {
                    // ProcessGlobalHideFilter builds and caches the filter descriptor on this
                    // first activation; inactive filters get no descriptor until the user turns
                    // them on.
                    if (pair.Value.IsActivated)
                    {
                        ProcessGlobalHideFilter(pair.Key, true);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Highlight styles are read first because the cell conditions resolve their style names
        /// against that list; row styles do not depend on either. The row and cell readers load
        /// their own copy of the RadGridView XAML, since TLVstyles only receives its Source at the
        /// end of this method.
        /// </summary>
        private void LoadStyles()
        {
            List<HighlightStyle> highlightStyles = ReadHighlightStyles();
            ReadRowHighlightStyles();
            ReadCellHighlightConditions(highlightStyles);

            FenraTraStyles.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/FenraTra/FenraTraResourceDictionary.xaml");            
            TLVstyles.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadGridView.xaml");
        }

        /// <summary>
        /// Turns each row of the table named "HightlightStyles" (spelled as in the configuration)
        /// into a HighlightStyle with the raw name, color and weight strings; nothing is validated
        /// here. A missing table gives an empty list, which leaves every cell condition on its
        /// default style.
        /// </summary>
        private List<HighlightStyle> ReadHighlightStyles()
        {
            List<HighlightStyle> highlightStyles = new List<HighlightStyle>();
            ITable highlightStylesTable = TLVModel.Config?.getTable("HightlightStyles");
            if (highlightStylesTable == null)
            {
                return highlightStyles;
            }

            foreach (IFieldCollection fieldCollection in highlightStylesTable.FieldCollectionTable)
            {
                HighlightStyle hs = new HighlightStyle();

                hs.Name = fieldCollection.getItemByName2("StyleName");
                hs.Foreground = fieldCollection.getItemByName2("Foreground");
                hs.Background = fieldCollection.getItemByName2("Background");
                hs.FontWeight = fieldCollection.getItemByName2("FontWeight");

                highlightStyles.Add(hs);
            }
            return highlightStyles;
        }

        /// <summary>
        /// Shows or hides the grid's busy indicator only in asynchronous dialog mode; otherwise the
        /// call does nothing. The update is marshalled synchronously to the grid's dispatcher at
        /// Background priority, so it can be called from a worker thread.
        /// </summary>
        public void SetBuisy(bool value)
        {
            //set/unset busy flag, only visible, if the call is asynchronous
            if (DCore.AsyncModeDialog)
            {
                TLVUC.Dispatcher.Invoke(DispatcherPriority.Background,
                                       new Action(delegate ()
                                       {
                                           TLVUC.IsBusy = value;
                                       }));
            }
        }

        /// <summary>
        /// Applies grid options from OptionsCollection and loads the global hide filter and check
        /// instruction structures into the model. Options that are missing usually leave the grid's
        /// own default in place; the exceptions are ShowColumnFooters and ScrollMode, which are set
        /// explicitly either way, and the alternate row brush, which falls back to WhiteSmoke.
        /// </summary>
        private void SetXMLConfig()
        {
            //Grid-Settings
            if (OptionsCollection != null)
            {
                IField optionField = OptionsCollection.getItemByName("FrozenColumnCount");
                if (optionField != null)
                {
                    // The raw Value is cast to string, so this option must hold a string. A value
                    // that is not an integer still gets assigned, as 0, because TryParse leaves
                    // its output at 0 on failure; for example "two" gives no frozen columns.
                    string frozenColumnCount = (string)optionField.Value;
                    if (!String.IsNullOrEmpty(frozenColumnCount))
                    {
                        int value;
                        int.TryParse(frozenColumnCount, out value);
                        TLVUC.FrozenColumnCount = value;
                    }
                }

                optionField = OptionsCollection.getItemByName("CanUserFreezeColumns");
                if (optionField != null)
                {
                    // The flag can only be switched on here; any value other than "true" in any
                    // letter case leaves the grid's default untouched.
                    if (optionField.StringValue.ToLower() == "true")
                    {
                        TLVUC.CanUserFreezeColumns = true;
                    }
                }

                optionField = OptionsCollection.getItemByName("FrozenColumnsSplitterVisibility");
                if (optionField != null)
                {
                    // Only "visible" and "hidden" are recognised, in any letter case; any other
                    // value, such as "collapsed", leaves the splitter's default.
                    if (optionField.StringValue.ToLower() == "visible")
                    {
                        TLVUC.FrozenColumnsSplitterVisibility = Visibility.Visible;
                    }
                    else if (optionField.StringValue.ToLower() == "hidden")
                    {
                        TLVUC.FrozenColumnsSplitterVisibility = Visibility.Hidden;
                    }
                }

                optionField = OptionsCollection.getItemByName("AlternationCount");
                if (optionField != null)
                {
                    string alternationCount = optionField.StringValue;
                    // For example "2" alternates the background on every second row; a value that
                    // is not an integer sets the count to 0.
                    if (!String.IsNullOrEmpty(alternationCount))
                    {
                        int value;
                        int.TryParse(alternationCount, out value);
                        ConfigAlternationCount = value;
                        TLVUC.AlternationCount = value;
                    }
                }
                optionField = OptionsCollection.getItemByName("AlternateRowBackground");
                if (optionField != null)
                {
                    string alternateRowBackground = optionField.StringValue;
                    if (!String.IsNullOrEmpty(alternateRowBackground))
                    {
                        // BrushConverter accepts color names or hex strings, for example
                        // "LightGray" or "#FFEEEEEE"; the result is cast to SolidColorBrush and
                        // stored both on the grid and in ConfigAlternationBackground.
                        Brush theNewBackground = (SolidColorBrush)(new BrushConverter().ConvertFromString(alternateRowBackground));
                        if (theNewBackground != null)
                        {
                            ConfigAlternationBackground = theNewBackground;
                            TLVUC.AlternateRowBackground = theNewBackground;
                        }
                    }
                }

                // Fallback when the option is missing or empty, so the alternation brush is
                // defined whenever options exist.
                if (ConfigAlternationBackground == null)
                {
                    ConfigAlternationBackground = Brushes.WhiteSmoke;
                    TLVUC.AlternateRowBackground = Brushes.WhiteSmoke;
                }

                optionField = OptionsCollection.getItemByName("ShowColumnFooters");
                if (optionField != null)
                {
                    // Footers appear only for "true" in any letter case; any other value, and a
                    // missing option, turn them off, so footer aggregates added in SetColumns are
                    // only shown when this option is set.
                    if (optionField.StringValue.ToLower() == "true")
                    {
                        TLVUC.ShowColumnFooters = true;
                    }
                    else
                    {
                        TLVUC.ShowColumnFooters = false;
                    }
                }
                else
                {
                    TLVUC.ShowColumnFooters = false;
                }
                optionField = OptionsCollection.getItemByName("ScrollMode");
                if (optionField != null)
                {
                    // "realtime" and "mixed" both use RealTime scrolling; "mixed" also enables the
                    // column hiding done by the vertical scrollbar handlers. Any other value and a
                    // missing option give Deferred scrolling.
                    if (optionField.StringValue.ToLower() == "realtime")
                    {
                        TLVUC.ScrollMode = ScrollUpdateMode.RealTime;
                        IsScrollMixed = false;
                    }
                    else if (optionField.StringValue.ToLower() == "mixed")
                    {
                        TLVUC.ScrollMode = ScrollUpdateMode.RealTime;
                        IsScrollMixed = true;
                    }
                    else
                    {
                        TLVUC.ScrollMode = ScrollUpdateMode.Deferred;
                        IsScrollMixed = false;
                    }
                }
                else
                {
                    TLVUC.ScrollMode = ScrollUpdateMode.Deferred;
                    IsScrollMixed = false;
                }
                optionField = OptionsCollection.getItemByName("FilteringMode");
                if (optionField != null)
                {
                    // The initial true is overwritten by TryParse, which sets false when the text
                    // is not a boolean, so only "true" in any letter case selects grouped
                    // descriptors; for example "yes" selects simple descriptors. A missing option
                    // leaves the grid's mode.
                    bool value = true;
                    bool.TryParse(optionField.StringValue, out value);
                    if(value)
                    {
                        TLVUC.FilteringMode = FilteringMode.GroupedFilteringDescriptors;
                    }
                    else
                    {
                        TLVUC.FilteringMode = FilteringMode.SimpleFilteringDescriptors;
                    }
                }
                optionField = OptionsCollection.getItemByName("RowHeight");
                if (optionField != null)
                {
                    // An empty value gives 25, a value that is not an integer gives 0, and a
                    // missing field leaves the grid's default height; the image column later uses
                    // RowHeight as its default width.
                    string rowHeight = optionField.StringValue;
                    if (!String.IsNullOrEmpty(rowHeight))
                    {
                        int value;
                        int.TryParse(rowHeight, out value);
                        TLVUC.RowHeight = value;
                    }
                    else
                    {
                        TLVUC.RowHeight = 25;
                    }
                }

                // These three flags can only be switched on; the two highlight flags are read
                // later in the constructor by the row and cell style readers.
                optionField = OptionsCollection.getItemByName("PreActionAddLineNotify");
                if (optionField != null)
                {
                    if (optionField.StringValue.ToLower() == "true")
                    {
                        TLVModel.PreActionAddLineNotify = true;
                    }
                }

                optionField = OptionsCollection.getItemByName("RowHighLightStyles");
                if (optionField != null)
                {
                    if (optionField.StringValue.ToLower() == "true")
                    {
                        TLVModel.EnableRowHighliteStyles = true;
                    }
                }

                optionField = OptionsCollection.getItemByName("CellHighLightStyles");
                if (optionField != null)
                {
                    if (optionField.StringValue.ToLower() == "true")
                    {
                        TLVModel.EnableCellHighliteStyles = true;
                    }
                }
            }


            //GolobalFilters

            IStructure GlobalHideFiltersStr = TLVModel.Config?.getStructure(DCore.CDTNames.StructureName_GlobalHideFilters);
            // Each field of the global hide filter structure is one filter: its value says whether
            // it starts activated, and its attributes give the member path, the property, the
            // value to hide, editability, message, tooltip and icon.
            if (GlobalHideFiltersStr != null)
            {
                foreach (IField field in GlobalHideFiltersStr.FieldCollection)
                {
                    // IsActivated keeps the GlobalHideFilter default when the field value is not a
                    // boolean.
                    GlobalHideFilter oGlobalHideFilter = new GlobalHideFilter{Name = field.Name};

                    bool activated;
                    if (Boolean.TryParse(field.StringValue, out activated))
                    {
                        oGlobalHideFilter.IsActivated = activated;
                    }

                    // Only fields with attributes become filters; a field without attributes is
                    // dropped entirely.
                    if (field.Attributes != null)
                    {
                        oGlobalHideFilter.HideValue = field.Attributes.getItemByName2("HideValue");
                        oGlobalHideFilter.FenraTraPropertyPath = field.Attributes.getItemByName2("FenraTraPropertyPath");
                        oGlobalHideFilter.PropertyName = field.Attributes.getItemByName2("PropertyName");

                        bool editable;
                        if (Boolean.TryParse(field.Attributes.getItemByName2("IsEditable"), out editable))
                        {
                            oGlobalHideFilter.IsEditable = editable;
                        }
                        // The Resource and ToolTip attributes are treated as message keys first;
                        // when the lookup yields nothing but whitespace, the raw attribute text is
                        // used instead, so a literal caption also works.
                        string resource = DCore.FenraTraUtils.GetMessage(field.Attributes.getItemByName2("Resource"));
                        if (!string.IsNullOrWhiteSpace(resource))
                        {
                            oGlobalHideFilter.Message = resource;
                        }
                        else
                        {
                            oGlobalHideFilter.Message = field.Attributes.getItemByName2("Resource");
                        }
                        string tooltip = DCore.FenraTraUtils.GetMessage(field.Attributes.getItemByName2("ToolTip"));
                        if (!string.IsNullOrWhiteSpace(tooltip))
                        {
                            oGlobalHideFilter.ToolTip = tooltip;
                        }
                        else
                        {
                            oGlobalHideFilter.ToolTip = field.Attributes.getItemByName2("ToolTip");
                        }
                        string sIcon = field.Attributes.getItemByName2("Icon");
                        // Icons are looked up in the graphics folder below the root directory;
                        // when the file does not exist the filter simply has no icon.
                        string sIconFile = DCore.FenraTraUtils.GetRootDir() + @"\graphics\" + sIcon;

                        if (System.IO.File.Exists(sIconFile))
                        {                            
                            oGlobalHideFilter.Icon = new System.Drawing.Bitmap(sIconFile);
                            bool showIocn;
                            Boolean.TryParse(field.Attributes.getItemByName2("ShowIcon"), out showIocn);
                        }

                        // When two fields share a name, the first one read is kept and later ones
                        // are ignored.
                        if (!TLVModel.GlobalHideFilters.ContainsKey(field.Name))
                        {
                            TLVModel.GlobalHideFilters.Add(field.Name, oGlobalHideFilter);
                        }                        
                    }
                }
            }


            // Check instructions are only loaded when their field value parses as true and they
            // have attributes; everything else in this structure is skipped.
            IStructure CheckInstructions = TLVModel.Config?.getStructure(DCore.CDTNames.StructureName_CheckInstructions);
            if (CheckInstructions != null)
            {
                foreach (IField field in CheckInstructions.FieldCollection)
                {
                    bool activated = false;
                    bool.TryParse(field.StringValue, out activated);

                    if (activated)
                    {
                        if (field.Attributes != null)
                        {
                            CheckInstruction oCheckInstruction = new CheckInstruction { Name = field.Name };

                            oCheckInstruction.SuccessValue = field.Attributes.getItemByName2("SuccessValue");
                            oCheckInstruction.FenraTraPropertyPath = field.Attributes.getItemByName2("FenraTraPropertyPath");
                            oCheckInstruction.PropertyName = field.Attributes.getItemByName2("PropertyName");
                            string resource = DCore.FenraTraUtils.GetMessage(field.Attributes.getItemByName2("Resource"));
                            if (!string.IsNullOrWhiteSpace(resource))
                            {
                                oCheckInstruction.Message = resource;
                            }
                            else
                            {
                                oCheckInstruction.Message = field.Attributes.getItemByName2("Resource");
                            }
                            string sIcon = field.Attributes.getItemByName2("Icon");
                            string sIconFile = DCore.FenraTraUtils.GetRootDir() + @"\graphics\" + sIcon;
                            // ShowIcon ends true only when the icon file exists and the ShowIcon
                            // attribute parses as true.
                            oCheckInstruction.ShowIcon = false;
                            if (System.IO.File.Exists(sIconFile))
                            {
                                oCheckInstruction.Icon = new System.Drawing.Bitmap(sIconFile);
                                bool showIocn;
                                Boolean.TryParse(field.Attributes.getItemByName2("ShowIcon"), out showIocn);
                                oCheckInstruction.ShowIcon = showIocn;
                            }
                            oCheckInstruction.IgnoreTransferModelModified = false;
                            string sIgnoreTransferModelModified = field.Attributes.getItemByName2("IgnoreTransferModelModified");
                            // These three flags accept "1" or "true" in any letter case; for
                            // example "TRUE" sets the flag and "yes" leaves it false.
                            if (sIgnoreTransferModelModified == "1" || sIgnoreTransferModelModified.ToLower() == "true")
                            {
                                oCheckInstruction.IgnoreTransferModelModified = true;
                            }
                            oCheckInstruction.IgnoreOnSave = false;
                            string sIgnoreOnSave = field.Attributes.getItemByName2("IgnoreOnSave");
                            if (sIgnoreOnSave == "1" || sIgnoreOnSave.ToLower() == "true")
                            {
                                oCheckInstruction.IgnoreOnSave = true;
                            }

                            oCheckInstruction.DisableRow = false;
                            string sDisableRow = field.Attributes.getItemByName2("DisableRow");
                            if (sDisableRow == "1" || sDisableRow.ToLower() == "true")
                            {
                                oCheckInstruction.DisableRow = true;
                            }

                            // As with hide filters, the first instruction with a given name is
                            // kept.
                            if (!TLVModel.CheckInstructions.ContainsKey(field.Name))
                            {
                                TLVModel.CheckInstructions.Add(field.Name, oCheckInstruction);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Decides whether the grid shows a tree: the TreeListMode option is read as a boolean,
        /// with true used when the option is missing or not a boolean. In user profile mode the
        /// value stored in the profile file replaces the option. Tree mode gates
        /// ExpandAllRowsAccordingToCriteria and the expand step in BTN_CLEARFILTERS_Click.
        /// </summary>
        public void SetTreeListMode()
        {
            bool isDynamic = true;
            IField TreeListMode = OptionsCollection?.getItemByName("TreeListMode");
            if (TreeListMode != null)
            {
                if (!Boolean.TryParse(TreeListMode.StringValue, out isDynamic))
                {
                    isDynamic = true;
                }
            }

            if (DCore.UserProfileMode)
            {
                isDynamic = UserProfile.UserProfile.TLV_Read_TreeListMode(TLVModel.TLV, DCore.UserProfileFileName);
            }
            TLVModel.IsTreeListMode = isDynamic;
        }

        /// <summary>
        /// Builds one row style per row of the RowHightlightStyles table when row highlighting is
        /// enabled. A row needs a StyleName, a Foreround and a Background. Its optional Attribute
        /// field, when it has attributes, also needs both a value and an AttributeValue, or the row
        /// is skipped. Each style is based on the core tree list row style and sets both colors.
        /// </summary>
        private void ReadRowHighlightStyles()
        {
            DCore.Log?.WriteDebug("");
            if (!TLVModel.EnableRowHighliteStyles)
            {
                return;
            }

            RowHighlightStyles = new List<RowHighlightStyleDescription>();

            //Create the Style Holder
            ITable Styles = TLVModel.Config?.TableCollection.getItemByName("RowHightlightStyles");
            if (Styles != null)
            {
                foreach (IFieldCollection fieldCollection in Styles.FieldCollectionTable)
                {
                    string sStyleName = fieldCollection.getItemByName2("StyleName");
                    if (!string.IsNullOrWhiteSpace(sStyleName))
                    {
                        string sSubType = fieldCollection.getItemByName2("Subtype");
                        if (!string.IsNullOrWhiteSpace(sStyleName))
                        {
                            string sStructureName = fieldCollection.getItemByName2("StructureName");
                            // When the Attribute field is missing, or present without attributes,
                            // the row is still accepted with an empty attribute and value.
                            IField field = fieldCollection.getItemByName("Attribute");
                            string sAttribute = String.Empty;
                            string sAttributeValue = string.Empty;
                            if (field != null)
                            {
                                if (field.Attributes != null)
                                {
                                    sAttribute = field.StringValue;
                                    if (string.IsNullOrWhiteSpace(sAttribute))
                                    {
                                        continue;
                                    }
                                    sAttributeValue = field.Attributes.getItemByName2("AttributeValue");
                                    if (string.IsNullOrWhiteSpace(sAttributeValue))
                                    {
                                        continue;
                                    }
                                }
                            }


                            // The foreground key is spelled "Foreround" in the configuration and
                            // must be written that way there.
                            string sForeround = fieldCollection.getItemByName2("Foreround");
                            if (!string.IsNullOrWhiteSpace(sForeround))
                            {
                                string sBackground = fieldCollection.getItemByName2("Background");
                                if (!string.IsNullOrWhiteSpace(sBackground))
                                {


                                    // A fresh dictionary is loaded from the XAML for each accepted
                                    // row, only to fetch the core row style used as the base.
                                    ResourceDictionary resourceDictionary = new ResourceDictionary();
                                    resourceDictionary.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadGridView.xaml");
                                    Style style = new Style(typeof(Telerik.Windows.Controls.TreeListView.TreeListViewRow))
                                    {
                                        BasedOn = (Style)resourceDictionary["FenraTraTreeListViewRowCoreStyle"]
                                    };

                                    // ColorConverter accepts names or hex strings; a string it
                                    // cannot convert raises an exception out of this method.
                                    Setter setterforeground = new Setter(Telerik.Windows.Controls.TreeListView.TreeListViewRow.ForegroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString(sForeround)));
                                    style.Setters.Add(setterforeground);


                                    Setter setterbackground = new Setter(Telerik.Windows.Controls.TreeListView.TreeListViewRow.BackgroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString(sBackground)));
                                    style.Setters.Add(setterbackground);

                                    RowHighlightStyleDescription oRowHighlightStyleDescription = new RowHighlightStyleDescription();
                                    oRowHighlightStyleDescription.Attribute = sAttribute;
                                    oRowHighlightStyleDescription.AttributeValue = sAttributeValue;
                                    oRowHighlightStyleDescription.Background = sBackground;
                                    oRowHighlightStyleDescription.Foreground = sForeround;
                                    oRowHighlightStyleDescription.StructureName = sStructureName;
                                    oRowHighlightStyleDescription.StyleName = sStyleName;
                                    oRowHighlightStyleDescription.Subtype = sSubType;
                                    oRowHighlightStyleDescription.Style = style;
                                    RowHighlightStyles.Add(oRowHighlightStyleDescription);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Installs a RowStyle selector on the grid. The controller row tells it where to read each
        /// row's style id (subtype, structure and attribute), and each style row maps an id to
        /// foreground and background colors. Both tables must be given, or the grid's selector is
        /// left unchanged.
        /// </summary>
        public void SetRowHighlightControllerAndStyles(XPlmComDataTypes.ITable rowHighlightController, XPlmComDataTypes.ITable rowHighlightStyles)
        {
            DCore.Log?.WriteDebug("");
            RowStyle rowStyle = new RowStyle();

            //Define controller for Style-Controlling
            if (rowHighlightController != null && rowHighlightStyles != null)
            {
                //Define Controller
                try
                {
                    // Only the entry at index 1 of the controller table is used; a failure here is
                    // logged and the style rows are still processed.
                    XPlmComDataTypes.IFieldCollection ch_fieldCollection = rowHighlightController.FieldCollectionTable[1];
                    if (ch_fieldCollection != null)
                    {
                        string subType = ch_fieldCollection.getItemByName2("Subtype");
                        string structurename = ch_fieldCollection.getItemByName2("Structurename");
                        string attribut = ch_fieldCollection.getItemByName2("Attribut");

                        rowStyle.SetController(subType, structurename, attribut);
                    }
                }
                catch (Exception ex)
                {
                    DCore.Log?.WriteError(ex.ToString());
                }

                //Define Style-Set
                foreach (XPlmComDataTypes.IFieldCollection fieldCollection in rowHighlightStyles.FieldCollectionTable)
                {
                    // A style row needs an id and at least one of the two colors; rows without
                    // them are skipped silently.
                    string id = fieldCollection.getItemByName2("id");
                    string foregroundcolor = fieldCollection.getItemByName2("ForegroundColor");
                    string backgroundcolor = fieldCollection.getItemByName2("BackgroundColor");
                    if (!string.IsNullOrEmpty(id))
                    {
                        if (!string.IsNullOrEmpty(foregroundcolor) || !string.IsNullOrEmpty(backgroundcolor))
                        {
                            try
                            {
                                Style style = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewRow));

                                if (!string.IsNullOrEmpty(foregroundcolor))
                                {
                                    // Colors are written in the table without the hash sign, for
                                    // example "FF0000" becomes "#FF0000" and "80FF0000" a
                                    // half-transparent red. An invalid value is logged with its id
                                    // and that style is left out.
                                    Setter foreground = new Setter(Control.ForegroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString("#" + foregroundcolor)));
                                    style.Setters.Add(foreground);
                                }
                                if (!string.IsNullOrEmpty(backgroundcolor))
                                {
                                    Setter background = new Setter(Control.BackgroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString("#" + backgroundcolor)));
                                    style.Setters.Add(background);
                                }

                                rowStyle.AddStyle(id, style);
                            }
                            catch (Exception ex)
                            {
                                DCore.Log?.WriteError("Invalid style. ID: " + id + " FG: " + foregroundcolor + " BG: " + backgroundcolor + ". Error Message: " + ex.Message);
                            }
                        }
                    }
                }

                // The selector replaces any earlier one, even when no style row was valid.
                TLVUC.RowStyleSelector = rowStyle;
            }
        }

        /// <summary>
        /// Builds the conditions that decide per cell which style a Text column uses. Named cell
        /// styles are first compiled from the highlight style list, each based on the core cell
        /// style. Then every row of the CellHighlightConditions table becomes a condition with its
        /// name, value, operator, optional interpreter with parameters, and a set of named styles.
        /// Nothing happens when cell highlighting is disabled or the table is missing.
        /// </summary>
        private void ReadCellHighlightConditions(List<HighlightStyle> highlightStyles)
        {
            DCore.Log?.WriteDebug("");
            if (!TLVModel.EnableCellHighliteStyles)
            {
                return;
            }

            ITable cellHighlightConditions = TLVModel.Config?.getTable("CellHighlightConditions");
            if (cellHighlightConditions == null)
            {
                return;
            }

            ResourceDictionary resourceDictionary = new ResourceDictionary();
            resourceDictionary.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadGridView.xaml");

            Dictionary<string, Style> resourceStyles = new Dictionary<string, Style>();

            foreach (HighlightStyle hs in highlightStyles)
            {
                if (!string.IsNullOrWhiteSpace(hs.Name))
                {
                    Style style = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewCell))
                    {
                        BasedOn = resourceDictionary["FenraTraGridViewCellCoreStyle"] as Style
                    };

                    if (!string.IsNullOrWhiteSpace(hs.Foreground))
                    {
                        Setter setterforeground = new Setter(Control.ForegroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString(hs.Foreground)));
                        style.Setters.Add(setterforeground);
                    }

                    if (!string.IsNullOrWhiteSpace(hs.Background))
                    {
                        Setter setterbackground = new Setter(Control.BackgroundProperty, new SolidColorBrush((Color)ColorConverter.ConvertFromString(hs.Background)));
                        style.Setters.Add(setterbackground);
                    }

                    if (!string.IsNullOrWhiteSpace(hs.FontWeight))
                    {
                        // FontWeightConverter accepts names such as "Bold" or "SemiBold"; the
                        // setter targets TextBlock.FontWeightProperty.
                        Setter setterFontWeigth = new Setter(TextBlock.FontWeightProperty, new FontWeightConverter().ConvertFromString(hs.FontWeight) as FontWeight?);
                        style.Setters.Add(setterFontWeigth);
                    }

                    // When two highlight styles share a name, the last one read replaces the
                    // earlier one.
                    resourceStyles[hs.Name] = style;
                }
            }

            //Get the 'defautl' style. So for situations in which no column type is specified by the XML
            Style cellStyle = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewCell))
            {
                BasedOn = resourceDictionary["FenraTraGridViewCellCoreStyle"] as Style
            };

            // The unnamed cell style above, based on the core cell style only, serves as the
            // fallback for every style reference that matches no named highlight style.
            CellHighlightConditions = new List<CellHighlightStyleCondition>();
            foreach (IFieldCollection fieldCollection in cellHighlightConditions.FieldCollectionTable)
            {
                CellHighlightStyleCondition condition = new CellHighlightStyleCondition();
                condition.Name = fieldCollection.getItemByName2("Name");
                condition.Value = fieldCollection.getItemByName2("Value");
                // The operator is stored lower-cased, so it can be written in any letter case in
                // the configuration.
                condition.Operator = fieldCollection.getItemByName2("Operator").ToLower();
                IField interpreterField = fieldCollection.getItemByName("Interpreter");
                if (interpreterField != null)
                {
                    condition.Interpreter = interpreterField.StringValue;
                    if (interpreterField.Attributes != null)
                    {
                        foreach (IField parameter in interpreterField.Attributes)
                        {
                            // Interpreter parameters come from the Interpreter field's attributes,
                            // keyed by attribute name; a repeated name keeps the last value.
                            condition.InterpreterParameters[parameter.Name] = parameter.StringValue;
                        }
                    }
                }
                // Set before the field loop, so a field whose own name is "DefaultStyle" replaces
                // this fallback entry.
                condition.Styles["DefaultStyle"] = cellStyle;

                foreach (IField field in fieldCollection)
                {
                    // Every field whose name contains "style" in any letter case becomes a style
                    // entry under that field name. For example a field "MatchStyle" with value
                    // "Red" maps to the compiled style "Red", and a value that names no compiled
                    // style maps to the default cell style.
                    if (field.Name.ToLower().Contains("style"))
                    {
                        Style style;
                        condition.Styles[field.Name] = resourceStyles.TryGetValue(field.StringValue, out style) ? style : cellStyle;
                    }
                }

                CellHighlightConditions.Add(condition);
            }
        }

        /// <summary>
        /// Creates the grid columns from the named configuration table, one row per column in table
        /// order. For each row it records a ColumnData in TLVModel.ColumnDataList, builds header
        /// and tooltip styles, adds the grid column for the configured ColumnType, and may attach a
        /// footer aggregate. Any exception ends processing: it is shown in a message box and the
        /// remaining rows get no columns, while columns added so far stay.
        /// </summary>
        private void SetColumns(string columndefinition)
        {
            DCore.Log?.WriteDebug("");

            try
            {
                //Images are stored here in environment fenratraRootDir is set to.
                string fenraTraRootGraphicsDir = System.IO.Path.Combine(Environment.GetEnvironmentVariable("fenraTraRootDir"), @"graphics\");

                //***** GENERATE MODEL COLUMNS *********************************************************************************************
                RowData.StatusManager statusManager = new RowData.StatusManager();
                // One status manager is shared by every FilterImages column created in this call,
                // so all of them register their filter names in the same dictionary.
                statusManager.FilterDictionary = new Dictionary<string, bool>();

                // colCount is the column's position used in the row bindings, such as "[3]" for
                // the fourth row of the table; totalColCount indexes TLVUC.Columns for footers.
                // Both advance once per configuration row, including rows whose type adds no grid
                // column.
                int colCount = 0;
                int totalColCount = 0;

                ColumnsConfiguration = TLVModel.Config?.TableCollection.getItemByName(columndefinition);
                if (ColumnsConfiguration != null)
                {
                    foreach(IFieldCollection fieldCollection in ColumnsConfiguration.FieldCollectionTable)
                    {
                        string caption = fieldCollection.getItemByName2("Caption");
                        string width = fieldCollection.getItemByName2("Width");
                        string height = fieldCollection.getItemByName2("Height");
                        string subType = fieldCollection.getItemByName2("Subtype");
                        string structurename = fieldCollection.getItemByName2("Structurename");
                        string attribut = fieldCollection.getItemByName2("Attribut");
                        string columnType = fieldCollection.getItemByName2("ColumnType");
                        string footer = fieldCollection.getItemByName2("Footer");
                        string tablename = fieldCollection.getItemByName2("Tablename");
                        string strow = fieldCollection.getItemByName2("Row");
                        string targetname = fieldCollection.getItemByName2("TargetName");
                        string rowID = fieldCollection.getItemByName2("RowID");
                        string comboboxOptions = fieldCollection.getItemByName2("ComboboxOptions");
                        string toolTip = fieldCollection.getItemByName2("ToolTip");
                        string cellTooltip = fieldCollection.getItemByName2("CellToolTip");
                        string interpreter = fieldCollection.getItemByName2("Interpreter");
                        string instanceProperty = fieldCollection.getItemByName2("IsInstanceProperty");
                        string filterType = fieldCollection.getItemByName2("FilterType");
                        string columnContextMenu = fieldCollection.getItemByName2("ColumnContextMenu");
                        string callbackparameter = fieldCollection.getItemByName2(DCore.CDTNames.FieldName_CallbackParameter);
                        string hyperLinkCallback = fieldCollection.getItemByName2("HyperLinkCallback");
                        string filterOperator = fieldCollection.getItemByName2("FilterOperator");
                        // Only "true" in any letter case makes the column editable.
                        bool editable = (fieldCollection.getItemByName2("Edit").ToLower() == "true");


                        int row;
                        // A missing or non-numeric Row value is stored as -1.
                        if (!int.TryParse(strow, out row))
                        {
                            row = -1;
                        }

                        if (String.IsNullOrEmpty(caption))
                        {
                            // An empty caption becomes a positional name, for example "Column 0"
                            // for the first row.
                            caption = "Column " + colCount.ToString();
                        }

                        if (String.IsNullOrEmpty(width))
                        {
                            // An empty width becomes "0", and later checks only apply a width
                            // greater than 0, so the grid sizes such columns itself.
                            width = "0";
                        }

                        if (String.IsNullOrEmpty(columnType))
                        {
                            columnType = "Text";
                        }
                        string CellHighlightStyleName = fieldCollection.getItemByName2("CellHighlightStyle");
                        CellHighlightStyleCondition cellHightlight = null;
                        if (!string.IsNullOrWhiteSpace(CellHighlightStyleName))
                        {
                             // The column's CellHighlightStyle names a condition; the first
                             // condition with that name is used, and no match or disabled cell
                             // highlighting leaves it null.
                             cellHightlight = CellHighlightConditions?.FirstOrDefault(x => x.Name == CellHighlightStyleName);
                        }
                        ColumnData CelData = new ColumnData();
                        CelData.Caption = caption;
                        // A width that is not a number throws here and ends column creation
                        // through the catch at the end of the method.
                        CelData.Width = double.Parse(width);
                        CelData.SubType = subType;
                        CelData.StructureName = structurename;
                        CelData.Attribute = attribut;
                        CelData.Editable = editable;
                        CelData.ColumnType = columnType;
                        CelData.TableName = tablename;
                        CelData.ComboboxOptions = comboboxOptions;
                        CelData.Row = row;
                        CelData.ToolTip = toolTip;
                        CelData.CellToolTip = cellTooltip;
                        CelData.Interpreter = interpreter;
                        CelData.FilterType = filterType;
                        CelData.ColumnContextMenu = columnContextMenu;
                        CelData.CallbackParameter = callbackparameter;
                        CelData.HyperLinkCallback = hyperLinkCallback;
                        CelData.RowID = rowID;
                        CelData.FilterOperator = filterOperator;
                        CelData.CellHighlightStyle = cellHightlight;

                        if (!string.IsNullOrWhiteSpace(instanceProperty))
                        {
                            // Convert.ToBoolean accepts "true" or "false" in any letter case;
                            // other text throws and also ends column creation.
                            CelData.IsInstanceProperty = Convert.ToBoolean(instanceProperty);
                        }
                        foreach (IField field in fieldCollection)
                        {
                            // A column may carry several fields named FilterImage; each one is one
                            // filter image used by the FilterImages column type.
                            if (field.Name == "FilterImage")
                            {
                                CelData.FilterImages.Add(field);
                            }
                        }

                        // ColumnDataList keeps configuration order, so index n in it describes the
                        // same column as the row binding "[n]"; SetUnlockOnSaveModified relies on
                        // that match.
                        TLVModel.ColumnDataList.Add(CelData);

                        if (!string.IsNullOrEmpty(height))
                        {
                            double.Parse(height);
                        }


                        //***** GENERATE GUI COLUMNS ******************************
                        Binding bind = new Binding("[" + colCount.ToString() + "]");

                        // All five possible header styles are created per column, based on
                        // read-only or editable and plain or distinct header styles from
                        // TLVstyles, plus an image header style; one is chosen below by filter
                        // type and editability.
                        Style styleRO = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewHeaderCell))
                        {
                            BasedOn = (Style)TLVstyles["GridViewHeaderCellStyle_READONLY_STRING"]
                        };

                        Style styleROD = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewHeaderCell))
                        {
                            BasedOn = (Style)TLVstyles["GridViewHeaderCellStyle_READONLY_DISTINCT"]
                        };

                        Style styleRW = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewHeaderCell))
                        {
                            BasedOn = (Style)TLVstyles["GridViewHeaderCellStyle_STRING"]
                        };

                        Style style = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewHeaderCell))
                        {
                            BasedOn = (Style)TLVstyles["GridViewHeaderCellStyle_IMAGE"]
                        };

                        Style styleRWD = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewHeaderCell))
                        {
                            BasedOn = (Style)TLVstyles["GridViewHeaderCellStyle_DISTINCT"]
                        };

                        Style headerStyle = null;
                        bool ShowDistinctFilters = false;

                        // Only FilterType "distinct" in any letter case selects a distinct header
                        // and turns on distinct filter lists; "text", "datetime" and any other
                        // value use the plain header. Editable columns take the read-write
                        // variant.
                        switch (CelData.FilterType.ToLower())
                        {
                            case "distinct":
                                if (!CelData.Editable)
                                {
                                    headerStyle = styleROD;
                                    ShowDistinctFilters = true;
                                }
                                else
                                {
                                    headerStyle = styleRWD;
                                    ShowDistinctFilters = true;
                                }
                                break;
                            case "text":
                            case "datetime":
                            default:
                                if (!CelData.Editable)
                                {
                                    headerStyle = styleRO;
                                }
                                else
                                {
                                    headerStyle = styleRW;
                                }
                                break;
                        }

                        // The same tooltip setter goes into all five header styles, because some
                        // column types ignore headerStyle and use a fixed one: Image uses styleRO,
                        // FilterImages uses style and DynamicLink uses styleRW.
                        Setter headerStyleSetter = new Setter(FrameworkContentElement.ToolTipProperty, CelData.ToolTip);
                        styleRO.Setters.Add(headerStyleSetter);
                        styleROD.Setters.Add(headerStyleSetter);
                        styleRW.Setters.Add(headerStyleSetter);
                        style.Setters.Add(headerStyleSetter);
                        styleRWD.Setters.Add(headerStyleSetter);
                        // The cell tooltip is bound only when CellToolTip names a public instance
                        // property of RowData, or is exactly "ColumnFilterImages.ToolTip", which
                        // becomes this column's filter image tooltip. Any other value leaves
                        // contentStyle null and the column's default cell style in place.
                        System.Reflection.PropertyInfo[] dynamicProperties = typeof(RowData).GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                        Style contentStyle = null;
                        if (dynamicProperties != null)
                        {
                            var reflectionProperty = dynamicProperties.Where(x => x.Name == cellTooltip).ToList();

                            Binding bindToolTip = null;
                            if (reflectionProperty.Count > 0)
                            {
                                bindToolTip = new Binding(cellTooltip);
                            }
                            else if (cellTooltip == "ColumnFilterImages.ToolTip")
                            {
                                bindToolTip = new Binding("ColumnFilterImages[" + colCount.ToString() + "].ToolTip");
                            }
                            if (bindToolTip != null)
                            {

                                contentStyle = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewCell))
                                {
                                    BasedOn = (Style)TLVstyles["FenraTraGridViewCellStyle"]
                                };

                                Setter contentStyleSetter = new Setter(FrameworkElement.ToolTipProperty, bindToolTip);
                                contentStyle.Setters.Add(contentStyleSetter);
                            }
                        }
                        // The ColumnType comparison is case-sensitive; a type not listed below
                        // adds no grid column, though its ColumnData was already recorded.
                        switch (CelData.ColumnType)
                        {
                            //######################################################################################################### Checkbox& Text ######################################################################
                            #region Checkbox& Text
                            case "CheckText":
                                {
                                    // Check and text column: each cell shows a checkbox whose
                                    // content is the column's text and whose checked state is the
                                    // row's WorkspaceModified flag, the same flag set in bulk by
                                    // AllModified, NoneModified, MovateModified and
                                    // LockedModified.
                                    FENRATRA_TEXT_DataColumn checkTextColumn = new FENRATRA_TEXT_DataColumn("");
                                    checkTextColumn.Header = CelData.Caption;
                                    checkTextColumn.IsReadOnly = CelData.Editable == false;
                                    checkTextColumn.Tag = rowID;
                                    checkTextColumn.HeaderCellStyle = headerStyle;
                                    checkTextColumn.ShowDistinctFilters = ShowDistinctFilters;
                                    if (CelData.Width > 0)
                                    {
                                        checkTextColumn.Width = CelData.Width;
                                    }
                                    checkTextColumn.DataMemberBinding = bind;
                                    if (contentStyle != null)
                                    {
                                        checkTextColumn.CellStyle = contentStyle;
                                    }
                                    DataTemplate CheckTextTemplate = new DataTemplate();
                                    FrameworkElementFactory CheckTextVisualTree = new FrameworkElementFactory(typeof(FenraTraDocumentCheckbox));
                                    Binding checkTextBind = new Binding("[" + colCount.ToString() + "]");
                                    CheckTextVisualTree.SetBinding(FenraTraDocumentCheckbox.ContentProperty, checkTextBind);
                                    Binding itemcheckStateBinding = new Binding("WorkspaceModified");
                                    CheckTextVisualTree.SetBinding(ToggleButton.IsCheckedProperty, itemcheckStateBinding);
                                    Binding rowDataBinding = new Binding("ThisRowdata");
                                    // The checkbox also gets the row object itself and is enabled
                                    // only while the row's CheckTextColumnEnabled is true.
                                    CheckTextVisualTree.SetBinding(FenraTraDocumentCheckbox.rowdata, rowDataBinding);
                                    Binding chktextcolBinding = new Binding("CheckTextColumnEnabled");
                                    CheckTextVisualTree.SetBinding(Control.IsEnabledProperty, chktextcolBinding);
                                    CheckTextTemplate.VisualTree = CheckTextVisualTree;
                                    CheckTextTemplate.Seal();
                                    checkTextColumn.CellTemplate = CheckTextTemplate;


                                    (TLVUC.Columns).Add(checkTextColumn);
                                    // Toggle clicks from the cell checkboxes bubble up to the grid
                                    // and are passed to the shared checkbox delegate of
                                    // FenraTraUITreeListView.
                                    TLVUC.AddHandler(ToggleButton.ClickEvent, new RoutedEventHandler(FenraTraUITreeListView.FenraTraDocumentCheckBoxDelegate.Invoke));

                                    break;
                                }
                            #endregion -------------------------------------------------------------------------------------------------------------- CReadOnly
                            //######################################################################################################### Checkbox,Text& Image ######################################################################
                            #region Checkbox Image& Text
                            case "CheckTextImage":
                                {
                                    FENRATRA_TEXT_DataColumn textImageColumn = new FENRATRA_TEXT_DataColumn("");
                                    textImageColumn.Header = CelData.Caption;
                                    textImageColumn.IsReadOnly = CelData.Editable == false;
                                    textImageColumn.Tag = rowID;
                                    textImageColumn.HeaderCellStyle = headerStyle;
                                    textImageColumn.ShowDistinctFilters = ShowDistinctFilters;
                                    if (CelData.Width > 0)
                                    {
                                        textImageColumn.Width = CelData.Width;
                                    }
                                    textImageColumn.DataMemberBinding = bind;
                                    if (contentStyle != null)
                                    {
                                        textImageColumn.CellStyle = contentStyle;
                                    }
                                    // Same check and text cell as CheckText, placed in a
                                    // horizontal panel after a 16 by 16 icon chosen from the row's
                                    // file extension.
                                    FrameworkElementFactory borderTemplate = new FrameworkElementFactory(typeof(StackPanel));
                                    borderTemplate.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
                                    borderTemplate.SetValue(StackPanel.HorizontalAlignmentProperty, HorizontalAlignment.Stretch);

                                    DataTemplate CheckTextTemplate = new DataTemplate();
                                    FrameworkElementFactory CheckTextVisualTree = new FrameworkElementFactory(typeof(FenraTraDocumentCheckbox));

                                    Binding checkTextBind = new Binding("[" + colCount.ToString() + "]");
                                    CheckTextVisualTree.SetBinding(FenraTraDocumentCheckbox.ContentProperty, checkTextBind);

                                    Binding itemcheckStateBinding = new Binding("WorkspaceModified");
                                    CheckTextVisualTree.SetBinding(ToggleButton.IsCheckedProperty, itemcheckStateBinding);

                                    Binding rowDataBinding = new Binding("ThisRowdata");
                                    CheckTextVisualTree.SetBinding(FenraTraDocumentCheckbox.rowdata, rowDataBinding);
                                    Binding chktextcolBinding = new Binding("CheckTextColumnEnabled");
                                    CheckTextVisualTree.SetBinding(Control.IsEnabledProperty, chktextcolBinding);

                                    FrameworkElementFactory imageTemplate = new FrameworkElementFactory(typeof(System.Windows.Controls.Image));
                                    imageTemplate.SetValue(System.Windows.Controls.Image.StretchProperty, Stretch.Uniform);//Fill
                                    double size = 16;
                                    imageTemplate.SetValue(System.Windows.Controls.Image.HeightProperty, size);
                                    imageTemplate.SetValue(System.Windows.Controls.Image.WidthProperty, size);
                                    imageTemplate.SetValue(System.Windows.Controls.Image.MarginProperty, new Thickness(0, 0, 5, 1));
                                    Binding fileExtensionBinding = new Binding("FileExtension");
                                    // The converter and its parameter both receive the
                                    // FileExtensionImages structure from the configuration, and
                                    // the parameter also carries the graphics folder below the
                                    // root directory.
                                    fileExtensionBinding.Converter = new FileExtensionToImageSourceConverter(DCore, TLVModel?.Config?.getStructure(DCore.CDTNames.StructureName_FileExtensionImages)?.FieldCollection);
                                    fileExtensionBinding.ConverterParameter = new object[] { TLVModel.Config?.getStructure(DCore.CDTNames.StructureName_FileExtensionImages), DCore.FenraTraUtils.GetRootDir() + @"\graphics" };
                                    imageTemplate.SetBinding(System.Windows.Controls.Image.SourceProperty, fileExtensionBinding);

                                    borderTemplate.AppendChild(imageTemplate);
                                    borderTemplate.AppendChild(CheckTextVisualTree);

                                    CheckTextTemplate.VisualTree = borderTemplate;
                                    CheckTextTemplate.Seal();
                                    textImageColumn.CellTemplate = CheckTextTemplate;

                                    (TLVUC.Columns).Add(textImageColumn);
                                    TLVUC.AddHandler(ToggleButton.ClickEvent, new RoutedEventHandler(FenraTraUITreeListView.FenraTraDocumentCheckBoxDelegate.Invoke));

                                    break;
                                }

                            #endregion -------------------------------------------------------------------------------------------------------------- CReadOnly
                            //######################################################################################################### ImageText ######################################################################

                            case "TextImage":
                                {
                                    // Text with a file type icon and no checkbox; the text is
                                    // disabled while CheckTextColumnEnabled is false.
                                    FENRATRA_TEXT_DataColumn textImageColumn = new FENRATRA_TEXT_DataColumn("");
                                    textImageColumn.Header = CelData.Caption;
                                    textImageColumn.IsReadOnly = CelData.Editable == false;
                                    textImageColumn.Tag = rowID;
                                    textImageColumn.HeaderCellStyle = headerStyle;
                                    textImageColumn.ShowDistinctFilters = ShowDistinctFilters;
                                    if (CelData.Width > 0)
                                    {
                                        textImageColumn.Width = CelData.Width;
                                    }
                                    textImageColumn.DataMemberBinding = bind;
                                    if (contentStyle != null)
                                    {
                                        textImageColumn.CellStyle = contentStyle;
                                    }
                                    DataTemplate dataTemplate = new DataTemplate();
                                    FrameworkElementFactory borderTemplate = new FrameworkElementFactory(typeof(StackPanel));
                                    borderTemplate.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
                                    borderTemplate.SetValue(StackPanel.HorizontalAlignmentProperty, HorizontalAlignment.Stretch);

                                    Binding textblockBind = new Binding("[" + colCount.ToString() + "]");
                                    FrameworkElementFactory textblockVisualTree = new FrameworkElementFactory(typeof(TextBlock));
                                    textblockVisualTree.SetBinding(TextBlock.TextProperty, textblockBind);

                                    Binding chktextcolBinding = new Binding("CheckTextColumnEnabled");
                                    textblockVisualTree.SetBinding(Control.IsEnabledProperty, chktextcolBinding);
                                    // The trigger turns the text gray while it is disabled, so
                                    // rows with the check column disabled are visibly dimmed.
                                    Trigger t = new Trigger();
                                    t.Property = TextBlock.IsEnabledProperty;
                                    t.Value = false;
                                    t.Setters.Add(new Setter(TextBlock.ForegroundProperty, new SolidColorBrush(Colors.Gray)));
                                    Style textstyle = new Style();
                                    textstyle.TargetType = typeof(TextBlock);
                                    textstyle.Triggers.Add(t);
                                    textblockVisualTree.SetValue(TextBlock.StyleProperty, textstyle);

                                    FrameworkElementFactory imageTemplate = new FrameworkElementFactory(typeof(System.Windows.Controls.Image));
                                    imageTemplate.SetValue(System.Windows.Controls.Image.StretchProperty, Stretch.Uniform);//Fill
                                    double size = 16;
                                    imageTemplate.SetValue(System.Windows.Controls.Image.HeightProperty, size);
                                    imageTemplate.SetValue(System.Windows.Controls.Image.WidthProperty, size);
                                    imageTemplate.SetValue(System.Windows.Controls.Image.MarginProperty, new Thickness(0, 0, 5, 1));
                                    Binding fileExtensionBinding = new Binding("FileExtension");
                                    fileExtensionBinding.Converter = new FileExtensionToImageSourceConverter(DCore, TLVModel?.Config?.getStructure(DCore.CDTNames.StructureName_FileExtensionImages)?.FieldCollection);
                                    fileExtensionBinding.ConverterParameter = new object[] { TLVModel.Config?.getStructure(DCore.CDTNames.StructureName_FileExtensionImages), DCore.FenraTraUtils.GetRootDir() + @"\graphics" };
                                    imageTemplate.SetBinding(System.Windows.Controls.Image.SourceProperty, fileExtensionBinding);

                                    borderTemplate.AppendChild(imageTemplate);
                                    borderTemplate.AppendChild(textblockVisualTree);

                                    dataTemplate.VisualTree = borderTemplate;
                                    dataTemplate.Seal();
                                    textImageColumn.CellTemplate = dataTemplate;

                                    (TLVUC.Columns).Add(textImageColumn);
                                    break;
                                }
                            #region Text

                            case "Text":
                                Telerik.Windows.Controls.GridViewDataColumn clm;
                                // Distinct-filter text columns use the stock data column; all
                                // other text columns use FENRATRA_TEXT_DataColumn, which
                                // ClearColumnFilter and OnFiltered treat specially.
                                if (CelData.FilterType.ToLower() == "distinct")
                                {
                                    clm = new Telerik.Windows.Controls.GridViewDataColumn();
                                }
                                else
                                {
                                    clm = new FENRATRA_TEXT_DataColumn("");
                                }
                                
                                clm.Header = CelData.Caption;
                                clm.IsReadOnly = CelData.Editable == false;
                                clm.Tag = rowID;
                                clm.HeaderCellStyle = headerStyle;
                                clm.ShowDistinctFilters = ShowDistinctFilters;
                                clm.ShowToolTipOnTrimmedText = true;
                                if (contentStyle != null)
                                {
                                    clm.CellStyle = contentStyle;
                                }

                                if (cellHightlight != null)
                                {
                                    // Cell highlighting is applied only to Text columns; the
                                    // selector receives the column position so it can read this
                                    // column's value from the row.
                                    clm.CellStyleSelector = new CellHighlightStyleSelector(colCount, cellHightlight);
                                }

                                if (CelData.Width > 0)
                                {
                                    clm.Width = CelData.Width;
                                }

                                clm.DataMemberBinding = bind;

                                (TLVUC.Columns).Add(clm);
                                break;
                                #endregion -------------------------------------------------------------------------------------------------------------- CReadOnly
                            //######################################################################################################### Image ######################################################################
                            case "Image":
                                // Image column: the cell shows the image from the row's
                                // two-argument indexer with false, and its tooltip shows the same
                                // column with true.
                                Telerik.Windows.Controls.GridViewImageColumn imageColumn = new Telerik.Windows.Controls.GridViewImageColumn();
                                imageColumn.Header = CelData.Caption;
                                imageColumn.ImageStretch = Stretch.Uniform;
                                imageColumn.Tag = rowID;
                                imageColumn.HeaderCellStyle = styleRO;

                                if (contentStyle != null)
                                {
                                    imageColumn.CellStyle = contentStyle;
                                }

                                if (CelData.Width > 0)
                                {
                                    imageColumn.Width = CelData.Width;
                                }
                                else
                                {
                                    //This should be a minor performance improvement. The image column will not now it width
                                    //and will use the 'space' provted by the framework.
                                    imageColumn.Width = TLVUC.RowHeight;
                                }

                                imageColumn.MaxWidth = 100;

                                //Load Image
                                Binding imageBinding = new Binding("[" + colCount.ToString() + ",false]");
                                imageColumn.DataMemberBinding = imageBinding;

                                //Create Tooltip
                                FrameworkElementFactory borderTemplateImage = new FrameworkElementFactory(typeof(StackPanel));
                                borderTemplateImage.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
                                borderTemplateImage.SetValue(StackPanel.HorizontalAlignmentProperty, HorizontalAlignment.Stretch);

                                FrameworkElementFactory imageTemplateImage = new FrameworkElementFactory(typeof(System.Windows.Controls.Image));

                                // The tooltip image is limited to 400 by 400 unless PopupHeight or
                                // PopupWidth give other numbers; a value that is present but not a
                                // number sets no limit on that side.
                                double popupHeight = 400;
                                string ImageHeight = fieldCollection.getItemByName2("PopupHeight");
                                if (ImageHeight.Length > 0)
                                {
                                    if (double.TryParse(ImageHeight, out popupHeight))
                                    {
                                        imageTemplateImage.SetValue(System.Windows.Controls.Image.MaxHeightProperty, popupHeight);
                                    }
                                }
                                else
                                {
                                    imageTemplateImage.SetValue(System.Windows.Controls.Image.MaxHeightProperty, popupHeight);
                                }

                                double popupWidth = 400;
                                string ImageWidth = fieldCollection.getItemByName2("PopupWidth");
                                if (ImageWidth.Length > 0)
                                {
                                    if (double.TryParse(ImageWidth, out popupWidth))
                                    {
                                        imageTemplateImage.SetValue(System.Windows.Controls.Image.MaxWidthProperty, popupWidth);
                                    }
                                }
                                else
                                {
                                    imageTemplateImage.SetValue(System.Windows.Controls.Image.MaxWidthProperty, popupWidth);
                                }

                                Binding bindImage = new Binding("[" + colCount.ToString() + ",true]");
                                imageTemplateImage.SetValue(System.Windows.Controls.Image.SourceProperty, bindImage);
                                imageTemplateImage.SetValue(System.Windows.Controls.Image.MarginProperty, new Thickness(0, 0, 0, 0));
                                borderTemplateImage.AppendChild(imageTemplateImage);

                                DataTemplate toolTipTemplate = new DataTemplate();
                                toolTipTemplate.VisualTree = borderTemplateImage;
                                toolTipTemplate.Seal();
                                imageColumn.ToolTipTemplate = toolTipTemplate;

                                (TLVUC.Columns).Add(imageColumn);

                                break;
                            //######################################################################################################### FilterImages ######################################################################
                            case "FilterImages":
                                // Filter images column: shows per row the image of the filter
                                // state recorded for this column and filters on that state's name,
                                // using the icons and tooltips named by the column's FilterImage
                                // fields.
                                FilterImageColumn filterImageColumn = new FilterImageColumn(statusManager);

                                Style imageCellStyle = new Style(typeof(Telerik.Windows.Controls.GridView.GridViewCell))
                                {
                                    BasedOn = (Style)TLVstyles["FenraTraGridViewCellCoreStyle"]
                                };

                                Setter imageCellPadding = new Setter(Control.PaddingProperty, new Thickness(0));
                                imageCellStyle.Setters.Add(imageCellPadding);

                                filterImageColumn.ShowFieldFilters = false;
                                filterImageColumn.Header = CelData.Caption;
                                filterImageColumn.Tag = rowID;
                                filterImageColumn.ImageStretch = Stretch.None;
                                filterImageColumn.UniqueName = interpreter;
                                filterImageColumn.IsResizable = false;
                                filterImageColumn.IsReadOnly = true;
                                filterImageColumn.HeaderCellStyle = style;
                                filterImageColumn.CellStyle = imageCellStyle;

                                if (statusManager.FilterDictionary == null)
                                {
                                    statusManager.FilterDictionary = new Dictionary<string, bool>();
                                }

                                Dictionary<string, ImageSource> imageDictionary = new Dictionary<string, ImageSource>();
                                Dictionary<string, string> toolTipDictionary = new Dictionary<string, string>();
                                foreach (IField filterImage in CelData.FilterImages)
                                {
                                    string filterName = filterImage.StringValue;
                                    // Every filter name is registered as false in the shared
                                    // status dictionary; a name used by several columns is
                                    // registered once.
                                    if (!statusManager.FilterDictionary.ContainsKey(filterName))
                                    {
                                        statusManager.FilterDictionary.Add(filterName, false);
                                    }

                                    string imageFileName = filterImage.Attributes.getItemByName2("ImageFileName");
                                    ImageSource image = null;
                                    // An image whose file does not exist gets no icon entry, but
                                    // its tooltip is still recorded.
                                    if (System.IO.File.Exists(fenraTraRootGraphicsDir + imageFileName))
                                    {
                                        image = Converter.ToImageSource2(fenraTraRootGraphicsDir + imageFileName);
                                    }
                                    if (image != null)
                                    {
                                        if (!imageDictionary.ContainsKey(filterName))
                                        {
                                            imageDictionary.Add(filterName, image);
                                        }
                                        // The model's image collection is shared by all columns
                                        // and keyed by filter name, so the first image registered
                                        // for a name wins.
                                        if (!TLVModel.ColumnFilterImageCollection.ContainsKey(filterName))
                                        {
                                            TLVModel.ColumnFilterImageCollection.Add(filterName, image);
                                        }
                                    }

                                    string imageToolTip = filterImage.Attributes.getItemByName2("ImageToolTip");
                                    if (!toolTipDictionary.ContainsKey(filterName))
                                    {
                                        toolTipDictionary.Add(filterName, imageToolTip);
                                    }
                                }

                                // Without a configured width, one image gives 22. More images give
                                // 20 per image plus one per image plus 2, raised to the next even
                                // number: 2 images give 44, and 3 images give 65, raised to 66.
                                if (CelData.Width > 0)
                                {
                                    filterImageColumn.Width = CelData.Width;
                                }
                                else if (imageDictionary.Count == 1)
                                {
                                    filterImageColumn.Width = imageDictionary.Count * 20 + 2;
                                }
                                else
                                {
                                    double filterImagesWidth = imageDictionary.Count * 20 + imageDictionary.Count + 2;
                                    if (filterImagesWidth % 2 == 0)
                                    {
                                        filterImageColumn.Width = filterImagesWidth;
                                    }
                                    else
                                    {
                                        filterImageColumn.Width = filterImagesWidth + 1;
                                    }
                                }

                                // When a cell tooltip is configured, contentStyle replaces the
                                // zero-padding image cell style assigned above.
                                if (contentStyle != null)
                                {
                                    filterImageColumn.CellStyle = contentStyle;
                                }

                                filterImageColumn.NameIconMap = imageDictionary;
                                filterImageColumn.ToolTips = toolTipDictionary;
                                filterImageColumn.FilterColumnOperator = filterOperator;
                                // Filtering uses the state name behind each cell, while the cell
                                // displays the matching image.
                                filterImageColumn.FilterMemberPath = "ColumnFilterImages[" + colCount.ToString() + "].Name";

                                bind = new Binding("ColumnFilterImages[" + colCount.ToString() + "].Image");
                                filterImageColumn.DataMemberBinding = bind;
                                (TLVUC.Columns).Add(filterImageColumn);
                                break;
                            //######################################################################################################### LockInfo ######################################################################
                            case "LockInfo":
                                // This column type only shows a message and adds no column, but
                                // the counters still advance for it.
                                com.fenratra.BelteDor.UserControls.FenraTraMessageBox.Show("ColoumnType 'LockInfo' is no longer supported. Please use generic ColumnTyp 'FilterImages'.",
                                                    "Attention",
                                                    false,
                                                    null,
                                                    com.fenratra.BelteDor.UserControls.FenraTraMessageBox.PictureArt.Info,
                                                    0);
                                break;
                            //######################################################################################################### Decimal ######################################################################
                            case "Decimal":
                                // Decimal values use a stock data column with deferred filtering,
                                // so filter input is applied after it is confirmed rather than on
                                // every keystroke.
                                Telerik.Windows.Controls.GridViewDataColumn dec = new Telerik.Windows.Controls.GridViewDataColumn();
                                dec.Header = CelData.Caption;
                                dec.IsReadOnly = CelData.Editable == false;
                                dec.Tag = rowID;
                                dec.HeaderCellStyle = headerStyle;
                                dec.ShowDistinctFilters = ShowDistinctFilters;
                                if (contentStyle != null)
                                {
                                    dec.CellStyle = contentStyle;
                                }
                                dec.IsFilteringDeferred = true;
                                if (CelData.Width > 0)
                                {
                                    dec.Width = CelData.Width;
                                }
                                dec.DataMemberBinding = bind;
                                (TLVUC.Columns).Add(dec);
                                break;
                            //######################################################################################################### Checkbox ######################################################################
                            case "Checkbox":
                                // Checkbox column: the grid column itself is read-only, and the
                                // cell template holds a checkbox that is enabled only for editable
                                // columns. The checkbox's IsChecked binds two-way by default, so
                                // toggling it writes back through the same converted binding.
                                FENRATRA_TEXT_DataColumn CheckboxWithStyle = new FENRATRA_TEXT_DataColumn("");

                                CheckboxWithStyle.Header = CelData.Caption;
                                CheckboxWithStyle.Tag = rowID;
                                CheckboxWithStyle.IsReadOnly = true;
                                CheckboxWithStyle.HeaderCellStyle = headerStyle;
                                CheckboxWithStyle.ShowDistinctFilters = ShowDistinctFilters;

                                if (contentStyle != null)
                                {
                                    CheckboxWithStyle.CellStyle = contentStyle;
                                }

                                //To fix the checkbox never displaying on editing.
                                bind.Converter = new FenraTraBoolConverter();

                                CheckboxWithStyle.DataMemberBinding = bind;

                                DataTemplate CheckboxTemplate = new DataTemplate();

                                FrameworkElementFactory checkBoxFactory = new FrameworkElementFactory(typeof(FenraTraDocumentCheckbox));

                                checkBoxFactory.SetValue(FenraTraDocumentCheckbox.HorizontalAlignmentProperty, HorizontalAlignment.Center);
                                checkBoxFactory.SetValue(FenraTraDocumentCheckbox.VerticalAlignmentProperty, VerticalAlignment.Center);
                                checkBoxFactory.SetValue(Control.IsEnabledProperty, CelData.Editable);
                                checkBoxFactory.SetBinding(FenraTraDocumentCheckbox.IsCheckedProperty, bind);

                                CheckboxTemplate.VisualTree = checkBoxFactory;
                                CheckboxTemplate.Seal();

                                CheckboxWithStyle.CellTemplate = CheckboxTemplate;

                                (TLVUC.Columns).Add(CheckboxWithStyle);

                                break;
                            //######################################################################################################### Checkbox2 ######################################################################
                            case "Checkbox2":
                                // Stock checkbox column that enters edit mode on a single cell
                                // click and converts the cell value to a boolean.
                                Telerik.Windows.Controls.GridViewCheckBoxColumn chk = new Telerik.Windows.Controls.GridViewCheckBoxColumn();

                                chk.Header = CelData.Caption;
                                chk.Tag = rowID;
                                chk.IsReadOnly = CelData.Editable == false;
                                chk.HeaderCellStyle = headerStyle;
                                chk.ShowDistinctFilters = ShowDistinctFilters;

                                if (contentStyle != null)
                                {
                                    chk.CellStyle = contentStyle;
                                }

                                chk.AutoSelectOnEdit = true;
                                chk.EditTriggers = GridViewEditTriggers.CellClick;

                                bind.Converter = new FenraTraBoolConverter();
                                chk.DataMemberBinding = bind;

                                (TLVUC.Columns).Add(chk);

                                break;
                            //######################################################################################################### Combobox ######################################################################
                            case "Combobox":
                                // Static combobox: options come from the configuration table named
                                // by ComboboxOptions, each row giving an id and a caption; the
                                // cell stores the selected option's ID and shows its Caption.
                                Telerik.Windows.Controls.GridViewComboBoxColumn comboBoxColumn = new Telerik.Windows.Controls.GridViewComboBoxColumn();
                                comboBoxColumn.Header = CelData.Caption;
                                comboBoxColumn.EditTriggers = GridViewEditTriggers.CellClick;
                                comboBoxColumn.IsReadOnly = CelData.Editable == false;
                                comboBoxColumn.Tag = rowID;
                                comboBoxColumn.HeaderCellStyle = headerStyle;
                                comboBoxColumn.ShowDistinctFilters = ShowDistinctFilters;
                                comboBoxColumn.IsLightweightModeEnabled = true;
                                if (CelData.Width > 0)
                                {
                                    comboBoxColumn.Width = CelData.Width;
                                }
                                string sOptions = fieldCollection.getItemByName2("ComboboxOptions");

                                List<ComboboxItem> list = new List<ComboboxItem>();
                                ITable SystemOptions = TLVModel.Config?.TableCollection.getItemByName(sOptions);
                                if (SystemOptions != null)
                                {
                                    foreach(IFieldCollection fieldColl in SystemOptions.FieldCollectionTable)
                                    {
                                        // The id field is looked up as "id", then "Id", then "ID",
                                        // and the caption as "Caption", then "caption".
                                        IField id = fieldColl.getItemByName("id");
                                        if(id==null)
                                        {
                                            id = fieldColl.getItemByName("Id");
                                        }
                                        if(id==null)
                                        {
                                            id = fieldColl.getItemByName("ID");
                                        }
                                        string optionId = id.StringValue;
                                        IField cap = fieldColl.getItemByName("Caption");
                                        if(cap==null)
                                        {
                                            cap = fieldColl.getItemByName("caption");
                                        }
                                        string optionCaption = cap.StringValue;
                                        ComboboxItem systemOption = new ComboboxItem(optionId, optionCaption);
                                        list.Add(systemOption);
                                    }
                                }
                                // The option list is stored on the ColumnData as well, so code
                                // holding the column data can resolve captions.
                                CelData.ComboboxItems = list;
                                comboBoxColumn.ItemsSource = list;
                                comboBoxColumn.SelectedValueMemberPath = "ID";
                                comboBoxColumn.DisplayMemberPath = "Caption";

                                comboBoxColumn.DataMemberBinding = bind;
                                if (contentStyle != null)
                                {
                                    comboBoxColumn.CellStyle = contentStyle;
                                }
                                (TLVUC.Columns).Add(comboBoxColumn);
                                break;
                            //######################################################################################################### DynamicCombobox ######################################################################
                            case "DynamicCombobox":
                                Telerik.Windows.Controls.GridViewComboBoxColumn dycb = new Telerik.Windows.Controls.GridViewComboBoxColumn();
                                dycb.Header = CelData.Caption;
                                dycb.EditTriggers = GridViewEditTriggers.CellClick;
                                dycb.IsReadOnly = CelData.Editable == false;
                                dycb.Tag = rowID;
                                dycb.HeaderCellStyle = headerStyle;
                                dycb.IsLightweightModeEnabled = true;
                                dycb.ShowDistinctFilters = ShowDistinctFilters;

                                if (CelData.Width > 0)
                                {
                                    dycb.Width = CelData.Width;
                                }
                                string DynamicComboboxId = fieldCollection.getItemByName2("ComboboxOptions");

                                // Per-row options: ComboboxOptions is used as a key into each
                                // row's DynamicComboxes, so "Sizes" binds to
                                // "DynamicComboxes[Sizes]" and rows can offer different lists.
                                dycb.ItemsSourceBinding = new Binding("DynamicComboxes[" + DynamicComboboxId + "]");
                                dycb.SelectedValueMemberPath = "ID";
                                dycb.DisplayMemberPath = "Caption";
                                dycb.DataMemberBinding = bind;
                                if (contentStyle != null)
                                {
                                    dycb.CellStyle = contentStyle;
                                }
                                (TLVUC.Columns).Add(dycb);
                                break;
                            //######################################################################################################### HyperLink ######################################################################
                            case "HyperLink":
                                // Hyperlink column: link clicks bubble to the grid and go to the
                                // shared hyperlink delegate of FenraTraUITreeListView.
                                Telerik.Windows.Controls.GridViewHyperlinkColumn hlcl = new Telerik.Windows.Controls.GridViewHyperlinkColumn();
                                hlcl.TargetName = targetname;
                                hlcl.Header = CelData.Caption;
                                hlcl.IsReadOnly = CelData.Editable == false;
                                hlcl.HeaderCellStyle = headerStyle;
                                hlcl.Tag = rowID;
                                hlcl.ShowDistinctFilters = ShowDistinctFilters;
                                if (contentStyle != null)
                                {
                                    hlcl.CellStyle = contentStyle;
                                }
                                if (CelData.Width > 0)
                                {
                                    hlcl.Width = CelData.Width;
                                }
                                hlcl.DataMemberBinding = bind;

                                //Click Eventhandling vor HLC
                                TLVUC.AddHandler(Hyperlink.ClickEvent, new RoutedEventHandler(FenraTraUITreeListView.HyperLinkClickDelegate.Invoke));
                                TLVUC.Columns.Add(hlcl);
                                break;
                            //######################################################################################################### DynamicLink ######################################################################
                            case "DynamicLink":
                                // Dynamic hyperlink column with the editable header style and no
                                // distinct filters, filtering deferred until confirmed.
                                Telerik.Windows.Controls.GridViewDynamicHyperlinkColumn dhlc = new Telerik.Windows.Controls.GridViewDynamicHyperlinkColumn();
                                dhlc.Tag = rowID;
                                dhlc.NavigateUrlMemberPaths = "";
                                dhlc.NavigateUrlFormatString = "{} {0}";
                                dhlc.TargetName = targetname;
                                dhlc.Header = CelData.Caption;
                                dhlc.HeaderCellStyle = styleRW;
                                dhlc.IsReadOnly = CelData.Editable == false;
                                if (contentStyle != null)
                                {
                                    dhlc.CellStyle = contentStyle;
                                }
                                dhlc.IsFilteringDeferred = true;
                                dhlc.ShowDistinctFilters = false;
                                if (CelData.Width > 0)
                                {
                                    dhlc.Width = CelData.Width;
                                }
                                dhlc.DataMemberBinding = bind;

                                (TLVUC.Columns).Add(dhlc);
                                break;
                        }

                        //***** FOOTER ************************************************************************************************
                        switch (footer)
                        {
                            // "Workspace" adds a text footer with the LocalWorkDir value from the
                            // configuration, for example "Workspace: C:\work"; no value means no
                            // footer.
                            case "Workspace":
                                string workspacePath = null;
                                IParameterList config = TLVModel.Config;
                                if (config != null)
                                {
                                    workspacePath = config.FieldCollection.getItemByName2("LocalWorkDir");
                                }
                                if (String.IsNullOrEmpty(workspacePath))
                                {
                                    break;
                                }
                                workspacePath = "Workspace: " + workspacePath;
                                StringFooter workspaceFooter = new StringFooter(workspacePath);
                                // Footers address the grid column at totalColCount, which is this
                                // row's column as long as every earlier configuration row added
                                // exactly one column.
                                TLVUC.Columns[totalColCount].AggregateFunctions.Add(workspaceFooter);
                                break;
                            // "Count" adds a row count aggregate captioned "Count: "; footers only
                            // show when the ShowColumnFooters option is on.
                            case "Count":
                                Telerik.Windows.Data.CountFunction countFunction = new Telerik.Windows.Data.CountFunction();
                                countFunction.Caption = "Count: ";
                                TLVUC.Columns[totalColCount].AggregateFunctions.Add(countFunction);
                                break;
                            default:
                                break;
                        }
                        colCount++;
                        totalColCount++;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        /// <summary>
        /// Reloads every row in FlatContent, passing the calling callback names and the columns
        /// those callbacks depend on, and advances the status bar once per row. An exception is
        /// logged and stops the remaining rows.
        /// </summary>
        public void RefreshRows(List<string> refreshCallingMethods = null, IXPlmDocument callbackOutput = null)
        {
            DCore.Log?.WriteDebug("");
            try
            {
                double counter = 0;
                Statusbar?.SetMaximum(TLVModel.FlatContent.Count);
                Statusbar?.SetValue(0);
                foreach (KeyValuePair<IXPlmDocument, RowData> mapping in TLVModel.FlatContent)
                {
                    // The dependency list is rebuilt for each row but is the same every time; null
                    // callback names give a null list.
                    mapping.Value.reloadRow(refreshCallingMethods, CollectColumnDependencies(refreshCallingMethods), false, callbackOutput);

                    counter++;
                    Statusbar?.SetValue(counter);
                }

                Statusbar?.End();
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Reloads the rows of pInput's direct children, plus the rows of their twin documents. A
        /// null input or no children does nothing. Children without a row in FlatContent, or whose
        /// row has no current document, are skipped.
        /// </summary>
        public void RefreshRow(IXPlmDocument pInput, List<string> refreshCallingMethods = null, IXPlmDocument callbackOutput = null)
        {
            DCore.Log?.WriteDebug("");
            List<IXPlmDocument> updateList = new List<IXPlmDocument>();

            if (pInput == null)
            {
                return;
            }
            if (pInput.Children == null)
            {
                return;
            }

            double counter = 0;
            Statusbar?.SetMaximum(pInput.Children.Count);
            Statusbar?.SetValue(0);
            foreach (IXPlmDocument doc in pInput.Children)
            {
                // updateList keeps each document from being reloaded twice, both when it appears
                // again among the children and when it is also another child's twin.
                if (!updateList.Contains(doc))
                {
                    updateList.Add(doc);

                    if (TLVModel.FlatContent.ContainsKey(doc))
                    {
                        RowData row = TLVModel.FlatContent[doc];
                        if (row.CurrentDocument != null)
                        {
                            row.reloadRow(refreshCallingMethods, CollectColumnDependencies(refreshCallingMethods), false, callbackOutput);

                            // A child whose parameters hold a twin collection also reloads every
                            // twin that has a row; the document itself, which may appear in its
                            // own twin list, is not reloaded again.
                            if (doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection) != null)
                            {
                                IXPlmDocumentCollection twinCollection;
                                if (doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection).Value is IXPlmDocumentCollection)
                                {

                                    twinCollection = (IXPlmDocumentCollection)doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection).Value;

                                    foreach (IXPlmDocument twinDoc in twinCollection)
                                    {
                                        if (!updateList.Contains(twinDoc))
                                        {
                                            updateList.Add(twinDoc);
                                            if (!twinDoc.Equals(doc))
                                            {
                                                if (TLVModel.FlatContent.ContainsKey(twinDoc))
                                                {
                                                    RowData twinRowData = TLVModel.FlatContent[twinDoc];
                                                    // Twins are reloaded with the third argument true,
                                                    // while direct children use false.
                                                    twinRowData.reloadRow(refreshCallingMethods, CollectColumnDependencies(refreshCallingMethods), true, callbackOutput);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        Statusbar?.SetValue(counter);
                        counter++;
                    }
                }
            }

            Statusbar?.End();
        }

        /// <summary>
        /// Returns the union of the columns that the given callbacks depend on, without duplicates
        /// and in order of first appearance; for example A with [c1, c2] and B with [c2, c3] gives
        /// [c1, c2, c3]. Callback names without dependencies add nothing, and null input gives
        /// null.
        /// </summary>
        private List<string> CollectColumnDependencies(List<string> refreshCallingMethods)
        {
            if (refreshCallingMethods == null)
            {
                return null;
            }
            List<string> dependencyColumList = new List<string>();
            foreach (string callbackName in refreshCallingMethods)
            {
                if (MenuCallbacks.MenuItemCallbackDependencies.ContainsKey(callbackName))
                {
                    foreach (string column in MenuCallbacks.MenuItemCallbackDependencies[callbackName])
                    {
                        if (!dependencyColumList.Contains(column))
                        {
                            dependencyColumList.Add(column);
                        }
                    }
                }
            }
            return dependencyColumList;
        }

        /// <summary>
        /// Expands rows for each criteria row in turn: every tree row whose value matches the
        /// criterion gets all its collapsed ancestors expanded. An exception, such as from a named
        /// structure that a row lacks, is logged and stops the remaining criteria.
        /// </summary>
        public void ExpandAllRowsAccordingToCriteria(ITable expandRowsCriteria)
        {
            try
            {

                foreach (IFieldCollection fieldCollection in expandRowsCriteria.FieldCollectionTable)
                {
                    string subType = fieldCollection.getItemByName2("Subtype");
                    string structurename = fieldCollection.getItemByName2("Structurename");
                    string attribut = fieldCollection.getItemByName2("Attribut");
                    string operators = fieldCollection.getItemByName2("Operator");
                    string value = fieldCollection.getItemByName2("Value");
                    ExpandAllRowsAccordingToCriteria(TLVModel.Rows, subType, structurename, attribut, operators, value);
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Walks the tree depth-first, children before the row itself, and only in tree list mode.
        /// A match expands the row's parents, not the row, so the matching row becomes visible but
        /// stays closed.
        /// </summary>
        private void ExpandAllRowsAccordingToCriteria(ObservableCollection<RowData> rows, String subType, String structurename, String attribute, String op, String val)
        {
            if (!TLVModel.IsTreeListMode)
            {
                return;
            }

            foreach (RowData rowData in rows)
            {
                if (rowData.Items != null)
                {
                    ExpandAllRowsAccordingToCriteria(rowData.Items, subType, structurename, attribute, op, val);
                }
                string value = string.Empty;
                // The subtype is compared in any letter case; an unknown subtype leaves the value
                // empty, so "NotEqual" with a non-empty value matches every such row.
                switch (subType.ToLower())
                {
                    case "fieldcollection":
                        value = rowData.CurrentDocument.ParameterList.FieldCollection.getItemByName2(attribute);
                        break;
                    case "structurecollection":
                        IStructure structure = rowData.CurrentDocument.ParameterList.StructureCollection.getItemByName(structurename);
                        value = structure.FieldCollection.getItemByName2(attribute);
                        break;
                }

                // Only "Equal" and "NotEqual" are recognised, compared case-sensitively; any other
                // operator expands nothing.
                switch (op)
                {
                    case "Equal":
                        if (val == value)
                        {
                            ExpandAllParents(rowData.ParentRowData);
                        }
                        break;
                    case "NotEqual":
                        if (val != value)
                        {
                            ExpandAllParents(rowData.ParentRowData);
                        }
                        break;
                }

            }
        }

        /// <summary>
        /// Climbs from the given row to the root, expanding each collapsed row, and stops at the
        /// first row that is already expanded, so rows above it are left as they are.
        /// </summary>
        private void ExpandAllParents(RowData rowdata)
        {
            if (rowdata != null)
            {
                if (rowdata.IsExpanded)
                {
                    return;
                }
                rowdata.IsExpanded = true;
                ExpandAllParents(rowdata.ParentRowData);
            }
        }

        /// <summary>
        /// Walks the whole row tree and sets each enabled row's WorkspaceModified to its
        /// ModelModified value converted to a boolean. The counter is shared by reference through
        /// the recursion and counts every visited row, so the status bar shows overall progress
        /// across levels.
        /// </summary>
        public void MovateModified(ObservableCollection<RowData> items, ref double counter, int max)
        {
            DCore.Log?.WriteDebug("");
            foreach (RowData item in items)
            {
                counter++;
                if (item.CheckTextColumnEnabled)
                {
                    if (item.CurrentDocument != null)
                    {

                        item.WorkspaceModified = Convert.ToBoolean(item.ModelModified);

                        Statusbar?.SetValue(counter);
                    }
                }

                if (item.Items != null)
                {
                    MovateModified(item.Items, ref counter, max);
                }
            }
        }

        /// <summary>
        /// Same walk as MovateModified, but checks every enabled row that has a document; rows with
        /// CheckTextColumnEnabled false keep their state.
        /// </summary>
        public void AllModified(ObservableCollection<RowData> items, ref double counter, int max)
        {
            DCore.Log?.WriteDebug("");
            foreach (RowData item in items)
            {
                counter++;
                if (item.CheckTextColumnEnabled)
                {
                    if (item.CurrentDocument != null)
                    {
                        item.WorkspaceModified = true;
                        Statusbar?.SetValue(counter);
                    }
                }

                if (item.Items != null)
                {
                    AllModified(item.Items, ref counter, max);
                }
            }
        }

        /// <summary>
        /// Same walk, clearing the check on every enabled row that has a document.
        /// </summary>
        public void NoneModified(ObservableCollection<RowData> items, ref double counter, int max)
        {
            DCore.Log?.WriteDebug("");
            foreach (RowData item in items)
            {
                counter++;
                if (item.CheckTextColumnEnabled)
                {
                    if (item.CurrentDocument != null)
                    {
                        item.WorkspaceModified = false;
                        Statusbar?.SetValue(counter);
                    }
                }

                if (item.Items != null)
                {
                    NoneModified(item.Items, ref counter, max);
                }
            }
        }

        /// <summary>
        /// Same walk, checking exactly those enabled rows whose document's LockedBy field in the
        /// metadata structure equals the current user and clearing all others. An empty LockedBy
        /// never counts as locked by the user.
        /// </summary>
        public void LockedModified(ObservableCollection<RowData> items, ref double counter, int max)
        {
            DCore.Log?.WriteDebug("");
            foreach (RowData item in items)
            {
                counter++;
                if (item.CurrentDocument != null)
                {
                    if (item.CheckTextColumnEnabled)
                    {
                        bool isLockedByUser = false;
                        IField lockedbyField = item.CurrentDocument.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_LockedBy, DCore.CDTNames.StructureName_MetaData);
                        if (lockedbyField != null && lockedbyField.StringValue != String.Empty && lockedbyField.StringValue == DCore.PLMUser)
                        {
                            isLockedByUser = true;
                        }

                        if (isLockedByUser)
                        {
                            item.WorkspaceModified = true;
                        }
                        else
                        {
                            item.WorkspaceModified = false;
                        }
                    }

                    Statusbar?.SetValue(counter);
                }

                if (item.Items != null)
                {
                    LockedModified(item.Items, ref counter, max);
                }
            }
        }

        /// <summary>
        /// Checks the rows of pInput's direct children only; grandchildren and children without a
        /// row are untouched, and no children means nothing happens.
        /// </summary>
        public void ActivateWorkspaceModified(IXPlmDocument pInput)
        {
            if (pInput.Children == null)
            {
                return;
            }

            foreach (IXPlmDocument doc in pInput.Children)
            {
                if (TLVModel.FlatContent.ContainsKey(doc))
                {
                    TLVModel.FlatContent[doc].WorkspaceModified = true;
                }
            }
        }

        /// <summary>
        /// Counterpart of ActivateWorkspaceModified, clearing the check on the rows of direct
        /// children only.
        /// </summary>
        public void DeactivateWorkspaceModified(IXPlmDocument pInput)
        {
            if (pInput.Children == null)
            {
                return;
            }

            foreach (IXPlmDocument doc in pInput.Children)
            {
                if (TLVModel.FlatContent.ContainsKey(doc))
                {
                    TLVModel.FlatContent[doc].WorkspaceModified = false;
                }
            }
        }

        /// <summary>
        /// For each checked row whose document is locked by the current user, writes "1" into the
        /// first column whose attribute is the UnlockOnSave field name, both in the row and in its
        /// TextBackups so the two agree. Unchecked rows, and rows locked by someone else, are left
        /// as they are.
        /// </summary>
        public void SetUnlockOnSaveModified(IXPlmDocument pInput)
        {
            foreach (KeyValuePair<IXPlmDocument, RowData> pair in TLVModel.FlatContent)
            {
                if (Convert.ToBoolean(pair.Value.WorkspaceModified) == true)
                {
                    IField lockedbyField = pair.Key.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_LockedBy, DCore.CDTNames.StructureName_MetaData);
                    if (lockedbyField != null && lockedbyField.StringValue != String.Empty && lockedbyField.StringValue == DCore.PLMUser)
                    {
                        // Row value positions line up with ColumnDataList, so index i both finds
                        // the column's attribute and addresses the row's value.
                        for (int i = 0; i < pair.Value.Columncount; i++)
                        {
                            if (TLVModel.ColumnDataList[i].Attribute == DCore.CDTNames.FieldName_UnlockOnSave)
                            {
                                pair.Value[i] = "1";
                                pair.Value.TextBackups[i] = "1";
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resets every row in FlatContent: every column whose attribute is the UnlockOnSave field
        /// name gets "0" in the row and in its TextBackups, whatever the row's check or lock state.
        /// </summary>
        public void UnsetUnlockOnSaveModified(IXPlmDocument pInput)
        {
            foreach (KeyValuePair<IXPlmDocument, RowData> pair in TLVModel.FlatContent)
            {
                for (int i = 0; i < pair.Value.Columncount; i++)
                {
                    if (TLVModel.ColumnDataList[i].Attribute == DCore.CDTNames.FieldName_UnlockOnSave)
                    {
                        pair.Value[i] = "0";
                        pair.Value.TextBackups[i] = "0";
                    }
                }
            }
        }

        public void BTN_COLLAPSE_ALL_Click(object sender, RoutedEventArgs e)
        {
            TLVUC.CollapseAllHierarchyItems();
        }

        public void BTN_EXPAND_ALL_Click(object sender, RoutedEventArgs e)
        {
            TLVUC.ExpandAllHierarchyItems();
        }

        public void BTN_SELECT_ALL_Click(object sender, RoutedEventArgs e)
        {
            TLVUC.SelectAll();
        }

        public void BTN_DESELECT_Click(object sender, RoutedEventArgs e)
        {
            TLVUC.SelectedItems.Clear();
        }

        /// <summary>
        /// Clears the filter of every column through ClearColumnFilter. In tree mode the first root
        /// item is then expanded again.
        /// </summary>
        public void BTN_CLEARFILTERS_Click(object sender, RoutedEventArgs e)
        {
            foreach (Telerik.Windows.Controls.GridViewColumn column in TLVUC.Columns)
            {
                ClearColumnFilter(column);
            }

            if (TLVModel.IsTreeListMode && TLVUC.Items.Count > 0)
            {
                TLVUC.ExpandHierarchyItem(TLVUC.Items[0]);
            }
        }

        /// <summary>
        /// Opens the global hide filter choice for the clicked button. With no filters it does
        /// nothing. With exactly one filter it toggles that filter directly, if it is editable,
        /// without showing a menu. Otherwise it builds a new context menu each time, one checkable
        /// item per filter, disabled for filters that are not editable.
        /// </summary>
        public void InitGlobalHideFilter(object sender)
        {
            try
            {
                if (TLVModel.GlobalHideFilters.Count == 0)
                {
                    return;
                }

                //If just one filter has be be performed, do not opena context menu.
                if (TLVModel.GlobalHideFilters.Count == 1)
                {
                    var pair = TLVModel.GlobalHideFilters.First();
                    bool activation = pair.Value.IsActivated ? false : true;
                    if (pair.Value.IsEditable)
                    {
                        ProcessGlobalHideFilter(pair.Key, activation);
                    }
                    return;
                }


                // Menu and item styles are based on the context menu styles from the
                // RadContextMenu XAML, loaded fresh on every call.
                ResourceDictionary resourceDictionary = new ResourceDictionary();
                resourceDictionary.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadContextMenu.xaml");

                Style menuItemStyle = new Style(typeof(Telerik.Windows.Controls.RadMenuItem))
                {
                    BasedOn = (Style)resourceDictionary["FenraTraContextMenuItemStyle"]
                };

                Style ctxMenueStyle = new Style(typeof(Telerik.Windows.Controls.RadContextMenu))
                {
                    BasedOn = (Style)resourceDictionary["RadContextMenuStyle"]
                };


                RadContextMenu cMenu = new RadContextMenu();

                cMenu.Style = ctxMenueStyle;
                cMenu.ItemContainerStyle = menuItemStyle;



                foreach (KeyValuePair<string, GlobalHideFilter> pair in TLVModel.GlobalHideFilters)
                {
                    // Each item carries the filter key in Tag and starts checked when the filter
                    // is active, so the click handler can look the filter up again.
                    RadMenuItem item = new RadMenuItem
                    {
                        Icon = null,
                        Header = pair.Value.Message,
                        IsCheckable = true,
                        IsChecked = pair.Value.IsActivated,
                        Tag = pair.Key,
                        IsEnabled = pair.Value.IsEditable,
                    };
                    if(!string.IsNullOrEmpty(pair.Value.ToolTip))
                    {
                        item.ToolTip = pair.Value.ToolTip;
                    }
                    cMenu.Items.Add(item);
                }

                // After a click the item's IsChecked state is passed on, so the filter is switched
                // on or off to match the check mark.
                cMenu.ItemClick += (s, e) => {
                    RadMenuItem checkedItem = e.OriginalSource as RadMenuItem;
                    ProcessGlobalHideFilter((string)checkedItem.Tag, checkedItem.IsChecked);
                };


                // The menu is attached to the sender taken as a Button and opened at once.
                RadContextMenu.SetContextMenu(sender as Button, cMenu);
                cMenu.IsOpen = true;
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Switches one global hide filter and keeps its descriptor cached on the filter.
        /// Activation adds the cached descriptor, or builds one on first use. Deactivation removes
        /// the cached descriptor; without one it logs an error and leaves the grid's filters
        /// unchanged. An unknown key does nothing.
        /// </summary>
        public void ProcessGlobalHideFilter(string GlobalHideFilterKey, bool Enable)
        {
            try
            {
                GlobalHideFilter filter;
                TLVModel.GlobalHideFilters.TryGetValue(GlobalHideFilterKey, out filter);
                if (filter == null)
                {
                    return;
                }

                filter.IsActivated = Enable;

                if (filter.IsActivated)
                {
                    if (filter.FilterDescriptor != null)
                    {
                        TLVUC.FilterDescriptors.Add((IFilterDescriptor)filter.FilterDescriptor);
                    }
                    else
                    {
                        FilterDescriptor fd = new FilterDescriptor();
                        if (!String.IsNullOrWhiteSpace(filter.FenraTraPropertyPath))
                        {
                            // With a property path, the member calls the row indexer with path,
                            // property name and hide value, and rows stay visible only where it
                            // yields false. For example path "Meta", property "Status" and value
                            // "Obsolete" give "[Meta,Status,Obsolete]".
                            fd.Member = string.Format("[{0},{1},{2}]", filter.FenraTraPropertyPath, filter.PropertyName, filter.HideValue);
                            fd.Operator = FilterOperator.IsEqualTo;
                            fd.Value = false;
                        }
                        else if (GlobalHideFilterKey.ToLower() == "occurrencefilter")
                        {
                            // The key "occurrencefilter", in any letter case and without a
                            // property path, filters on the row's HideByOneInstancePerParent flag,
                            // keeping rows where it is false.
                            fd.Member = "HideByOneInstancePerParent";
                            fd.Operator = FilterOperator.IsEqualTo;
                            fd.Value = false;
                        }
                        else
                        {
                            DCore.Log?.WriteWarning(filter.Name+" not implemented yet!");
                        }

                        filter.FilterDescriptor = fd;
                        TLVUC.FilterDescriptors.Add(fd);
                    }
                }
                else
                {
                    if (filter.FilterDescriptor == null)
                    {
                        DCore.Log?.WriteError(filter.Name + "FilterDescriptor cache not found.");
                        return;
                    }
                    TLVUC.FilterDescriptors.Remove((IFilterDescriptor)filter.FilterDescriptor);
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Resets the filter of one column, chosen by its exact runtime type name, so a subclass of
        /// these types is not matched. FENRATRA_TEXT_DataColumn needs extra steps because it keeps
        /// its own filter text box and value.
        /// </summary>
        public void ClearColumnFilter(Telerik.Windows.Controls.GridViewColumn column)
        {
            string type = column.GetType().FullName;
            switch (type)
            {
                case "com.fenratra.BelteDor.TreeFilter.FilterImageColumn":
                    FilterImageColumn filterImageColumn = (FilterImageColumn)column;
                    filterImageColumn.ClearFilters();
                    break;
                case "Telerik.Windows.Controls.GridViewImageColumn":
                    GridViewImageColumn imageColumn = (GridViewImageColumn)column;
                    imageColumn.ClearFilters();
                    break;
                case "Telerik.Windows.Controls.GridViewComboBoxColumn":
                    GridViewComboBoxColumn comboBoxColumn = (GridViewComboBoxColumn)column;
                    comboBoxColumn.ClearFilters();
                    break;
                case "Telerik.Windows.Controls.GridViewDataColumn":
                    GridViewDataColumn dataColumn = (GridViewDataColumn)column;
                    dataColumn.ClearFilters();
                    break;
                case "com.fenratra.BelteDor.TreeListView.FENRATRA_TEXT_DataColumn":
                    FENRATRA_TEXT_DataColumn textColumn = (FENRATRA_TEXT_DataColumn)column;
                    // The manual reset flag is raised before the text box is emptied. The operator
                    // goes back to Contains, and the empty text is pushed to the bound source so
                    // the column's own filter value also ends up empty.
                    textColumn.isManualReset = true;
                    textColumn.filterTextbox.Text = "";
                    textColumn.ClearFilters();
                    textColumn.ColumnFilterDescriptor.FieldFilter.Filter1.Operator = FilterOperator.Contains;
                    textColumn.ColumnFilterDescriptor.Clear();
                    textColumn.Filtervalue = String.Empty;
                    if (textColumn.filterTextbox.GetBindingExpression(TextBox.TextProperty) != null)
                    {
                        textColumn.filterTextbox.GetBindingExpression(TextBox.TextProperty).UpdateSource();
                    }
                    break;
            }
        }
        /// <summary>
        /// Trims the operators offered in filter menus for comboboxes and FENRATRA_TEXT_DataColumn
        /// columns by removing the containment, ordering and null checks. Image and filter image
        /// columns, and other types, keep the full list.
        /// </summary>
        public void FilterOperatorsLoading(object sender, Telerik.Windows.Controls.GridView.FilterOperatorsLoadingEventArgs e)
        {
            string type = e.Column.GetType().FullName;
            switch (type)
            {
                case "com.fenratra.BelteDor.TreeFilter.FilterImageColumn":
                    break;
                case "Telerik.Windows.Controls.GridViewImageColumn":
                    break;
                case "Telerik.Windows.Controls.GridViewComboBoxColumn":
                case "com.fenratra.BelteDor.TreeListView.FENRATRA_TEXT_DataColumn":
                    e.AvailableOperators.Remove(FilterOperator.IsContainedIn);
                    e.AvailableOperators.Remove(FilterOperator.IsNotContainedIn);
                    e.AvailableOperators.Remove(FilterOperator.IsLessThan);
                    e.AvailableOperators.Remove(FilterOperator.IsLessThanOrEqualTo);
                    e.AvailableOperators.Remove(FilterOperator.IsGreaterThan);
                    e.AvailableOperators.Remove(FilterOperator.IsGreaterThanOrEqualTo);
                    e.AvailableOperators.Remove(FilterOperator.IsNull);
                    e.AvailableOperators.Remove(FilterOperator.IsNotNull);
                    break;
            }
        }

        /// <summary>
        /// When a filter is removed from a FENRATRA_TEXT_DataColumn without a new one being added,
        /// the full ClearColumnFilter reset runs, so the column's text box and stored value match
        /// the cleared filter. Other column types need no follow-up.
        /// </summary>
        public void OnFiltered(object sender, GridViewFilteredEventArgs e)
        {
            foreach (Telerik.Windows.Controls.GridViewColumn column in TLVUC.Columns)
            {
                if (e != null && e.ColumnFilterDescriptor != null && column == e.ColumnFilterDescriptor.Column)
                {
                    string type = column.GetType().FullName;
                    switch (type)
                    {
                        case "com.fenratra.BelteDor.TreeFilter.FilterImageColumn":
                            break;
                        case "Telerik.Windows.Controls.GridViewImageColumn":
                            break;
                        case "Telerik.Windows.Controls.GridViewDataColumn":
                            break;
                        case "com.fenratra.BelteDor.TreeListView.FENRATRA_TEXT_DataColumn":
                            if (e.Removed.Count() > 0 && e.Added.Count() == 0)
                            {
                                ClearColumnFilter(column);
                            }
                            break;
                    }
                }
            }
        }


        public void Filtering(object sender, GridViewFilteringEventArgs e)
        {
        }

        #endregion TLVPRESENTER

        #region Asynchrone Code

        //Process a lambda function on selected TLV objects
        public void ExecuteOnAllSelectedDocuments(Func<RowData, object> lambda, bool asBranch = false)
        {
            DCore.Log?.WriteDebug("");
            try
            {
                // Each selected item is handled as a RowData; errors in one row are logged inside
                // ExecuteOnRow, so the remaining selected rows are still processed.
                foreach (object obj in TLVUC.SelectedItems)
                {
                    RowData row = obj as RowData;
                    ExecuteOnRow(lambda, row, asBranch);
                }
            }
            catch (Exception e)
            {
                DCore.Log?.WriteError(e.ToString());
            }
        }

        //Process a lambda function on RowData
        public void ExecuteOnRow(Func<RowData, object> lambda, RowData rowData, bool asBranch = false)
        {
            DCore.Log?.WriteDebug("");
            try
            {
                // The lambda's result is converted to bool through dynamic; a result that is not a
                // bool throws, which is logged and skips the property change notice and the branch
                // recursion for this row.
                bool isLocked = (bool)(dynamic)lambda(rowData);
                // Raises the row's change notification after the lambda so the grid redraws values
                // that the lambda changed.
                rowData.TriggerPropertyChangedEvent();
                if (asBranch)
                {
                    // With asBranch, the same lambda runs on every descendant, depth-first, and
                    // each child's errors are logged separately.
                    foreach (var documentChild in rowData.Items)
                    {
                        ExecuteOnRow(lambda, documentChild, asBranch);
                    }
                }
            }
            catch (Exception e)
            {
                DCore.Log?.WriteError(e.ToString());
            }
        }

        #endregion Asynchrone Code

        /// <summary>
        /// Commits any pending edit in the current cell and takes it out of edit mode; without a
        /// current cell nothing happens.
        /// </summary>
        public void EndEdit()
        {
            DCore.Log?.WriteDebug("");
            if (TLVUC.CurrentCell != null)
            {
                TLVUC.CurrentCell.CommitEdit();
                TLVUC.CurrentCell.IsInEditMode = false;
            }
        }
    }
}
