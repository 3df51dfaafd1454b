/*
 * Hosts a Telerik RadTreeListView that shows document rows as a tree or as a flat list, with
 * context menus, column settings and user profiles. InitTreeListView must run first: it sets
 * DCore, Model, Presenter and MenuCallbacks, which nearly every other member uses, and then starts
 * loading. Loading is a list of parameterless steps chosen in SetLoadSteps. DataLoaded runs them
 * one per dispatcher-timer tick, while DataLoadedSync runs them all in one pass; FinishDataLoaded
 * ends both. User selection changes are sent to outside listeners as name paths and as documents.
 * While SetSelectedItems selects rows from code, the isCodeBehindSelection flag holds these
 * notifications back.
 */
using com.fenratra.BelteDor.ContextMenue;
using com.fenratra.BelteDor.Tools;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.BelteDor.UserProfile;
using com.fenratra.BelteDor.Workspace;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using System.Windows.Threading;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using XPlmComConnector;
using XPlmComDataTypes;
using Color = System.Windows.Media.Color;
using Image = System.Windows.Controls.Image;
using Path = System.IO.Path;
using GridViewColumn = Telerik.Windows.Controls.GridViewColumn;

namespace com.fenratra.BelteDor.TreeListView {
  public partial class FenraTraUITreeListView : UserControl, IContextMenuSupport {
    /// <summary>
    /// hasItsOwnUserProfile only decides whether the user profile is saved when the control
    /// unloads. The grid handlers wired below that log through DCore.Log need InitTreeListView to
    /// have set DCore before they fire.
    /// </summary>
    public FenraTraUITreeListView(bool hasItsOwnUserProfile = true) {
      InitializeComponent();

      // Both delegates are static, so each new instance overwrites them; they hold the handlers of
      // the most recently constructed control.
      HyperLinkClickDelegate = m_TreeListViewControl_HyperlinkClicked;
      FenraTraDocumentCheckBoxDelegate = m_TreeListViewControl_WorkspaceModifiedCheckBoxClick;
      m_TreeListViewControl.ShowGroupPanel = true;
      m_TreeListViewControl.BeginningEdit += m_TreeListViewControl_BeginningEdit;
      m_TreeListViewControl.Sorting += m_TreeListViewControl_Sorting;
      m_TreeListViewControl.ColumnWidthChanging += m_TreeListViewControl_ColumnWidthChanging;
      m_TreeListViewControl.ColumnReordering += m_TreeListViewControl_ColumnReordering;

      //UserProfile
      if (hasItsOwnUserProfile) {
        // The save itself still checks DCore.UserProfileMode at unload time, so a core without
        // profile mode writes nothing.
        this.Unloaded += UserProfile_Save; //auto save
      }

      // Passing null as the animation selector means no Telerik animation selector applies when
      // this context menu opens or closes.
      Telerik.Windows.Controls.Animation.AnimationManager.SetAnimationSelector(this.FenraTraTreeListViewContextMenu, null);
    }
    #region Properties
    /// <summary>
    /// Set only by InitTreeListView; until then any member that reads Model throws
    /// NullReferenceException.
    /// </summary>
    public TLVModel Model {
      get;
      set;
    }
    public TLVPresenter Presenter {
      get;
      set;
    }
    public ITable ColumnsDefinition {
      get;
      set;
    }
    /// <summary>
    /// Pass-through to the model's content document, so it needs Model to be set.
    /// </summary>
    public IXPlmDocument ContentFenraTraDocuments {
      get {
        return Model.ContentDataSourceFENRATRA;
      }
      set {
        Model.ContentDataSourceFENRATRA = value;
      }
    }
    /// <summary>
    /// Stored on MenuCallbacks, so it can only be used after InitTreeListView has created it.
    /// </summary>
    public Object CustomObject {
      get {
        return MenuCallbacks.CustomObject;
      }
      set {
        MenuCallbacks.CustomObject = value;
      }
    }
    /// <summary>
    /// Becomes true only in FinishDataLoaded; until then the selection handler sends no
    /// notifications.
    /// </summary>
    public bool IsTreeListViewInitilized {
      get;
      set;
    }
    public bool IsReadyForRendering {
      get;
      set;
    }
    public MenuCall MenuCallbacks {
      get;
      set;
    }
    public Core DCore {
      get;
      set;
    }
    public TreeListViewEventAdapter EventAdapter {
      get;
      private set;
    }

    /// <summary>
    /// Filled by SetLoadSteps. If DataLoaded runs while this is still empty, the first tick finds
    /// no step and stops the timer.
    /// </summary>
    private IEnumerable<Action> loadSteps = Enumerable.Empty<Action>();

    /// <summary>
    /// The same tag text is passed to MenuCall and to BuildGenericInputDocument in this class.
    /// </summary>
    public string InvokerTag {
      get;
      private set;
    } = "SAVEPREVIEW";
    #endregion
    #region Register Unmanaged Window
    /// <summary>
    /// Win32 call that FinishDataLoaded uses to bring the window in DCore.InvocatorWNDHandle to the
    /// front.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("User32.dll")]
    public static extern Boolean BringWindowToTop(IntPtr hWnd);
    #endregion
    #region Events
    public static HyperLinkClick HyperLinkClickDelegate;
    public static FenraTraDocumentCheckBoxClick FenraTraDocumentCheckBoxDelegate;
    /// <summary>
    /// Carries one name path per selected row; ActiveXSelectionChanged2 carries the selected rows'
    /// documents instead.
    /// </summary>
    public event EventHandler<IFieldCollectionTable> ActiveXSelectionChanged;
    public event EventHandler<IXPlmDocument> ActiveXSelectionChanged2;
    public event EventHandler<IXPlmDocument> ActiveXMenuCallNotify;
    public event EditEndedEventHandler EditEnded;
    /// <summary>
    /// Raised only in async mode, because the synchronous loader has already finished when
    /// DataLoadedSync returns.
    /// </summary>
    public event EventHandler DataLoadedNotify;
    #endregion

    #region Methods
    /// <summary>
    /// The order of steps matters here: images come before the menus that use them, the model
    /// before the presenter, and the presenter before the column menus. Load steps must be chosen
    /// before loading starts. Any exception ends the rest of the setup and is only logged.
    /// </summary>
    public void InitTreeListView(Core core, IParameterList config, IXPlmDocument contentDocuments) {
      DCore = core;
      // LoadSettingsMenu and UserProfile_LoadDefault both walk this table. If it is missing, each
      // of them fails inside its own try block and logs the error.
      ColumnsDefinition = config.getTable(@"Columns");

      DCore.Log?.WriteDebug("");

      try {
        // LoadSettingsMenu later looks up the "URI_" image resources that this call registers.
        LoadImages();

        Model = new TLVModel(this, config);
        Model.DCore = core;
        Model.ContentDataSourceFENRATRA = contentDocuments;

        // The XAML bindings and the RowsTreeList or RowsList ItemsSource paths resolve against
        // this DataContext.
        m_TreeListViewControl.DataContext = Model;
        Presenter = new TLVPresenter(Model, ref m_TreeListViewControl, DCore);

        MenuCallbacks = new MenuCall(DCore, this, @"SAVEPREVIEW", config);
        // The handler puts the context menu's DataContext back to null each time it changes, so
        // the menu never inherits the grid's row data.
        FenraTraTreeListViewContextMenu.DataContextChanged += FenraTraTreeListViewContextMenu_DataContextChanged;
        ExecutedRoutedEventHandler contextMenuHandler = ContextMenu_KeyboardCommandHandler;

        // If the configured menu table is missing, the older table name is tried. When that table
        // exists, its name is written back into CDTNames, because Opening and
        // ExportFenraTraTreeListViewContextMenu look up ContextMenus under that name.
        ITable treeListViewContexMenuItems = Model.Config.getTable(DCore.CDTNames.TableName_ContextMenuItems_TreeListView);
        if (treeListViewContexMenuItems == null) {
          treeListViewContexMenuItems = Model.Config.getTable(@"ContextMenuItems_WS");// old fallback
          if (treeListViewContexMenuItems != null) {
            DCore.CDTNames.TableName_ContextMenuItems_TreeListView = treeListViewContexMenuItems.Name;
          }
        }
        MenuCallbacks.AddContextMenu(treeListViewContexMenuItems, contextMenuHandler);
        
        m_TreeListViewControl.SelectionChanged += m_TreeListViewControl_SelectionChanged;
        m_TreeListViewControl.FilterOperatorsLoading += Presenter.FilterOperatorsLoading;
        m_TreeListViewControl.Filtered += Presenter.OnFiltered;
        m_TreeListViewControl.Filtering += Presenter.Filtering;

        FenraTraTreeListViewContextMenu.Opening += FenraTraTreeListViewContextMenu_Opening;
        FenraTraTreeListViewContextMenu.ItemClick += FenraTraTreeListViewContextMenu_ItemClick;

        // The same RowHighlightStyle type is used for plain rows and alternate rows, so both look
        // the same.
        if (Model.EnableRowHighliteStyles) {
          m_TreeListViewControl.AlternateRowStyleSelector = new RowHighlightStyle();
          m_TreeListViewControl.RowStyleSelector = new RowHighlightStyle();
        }

        // The column menus below are added through Presenter.MenuCallbacks, which is used only
        // after this call.
        Presenter.InitTLVPresenter(MenuCallbacks);

        // Each column can name its own menu table. A missing table is logged and skipped, so the
        // other columns still get their menus.
        foreach (ColumnData cD in Model.ColumnDataList) {
          string colName = cD.ColumnContextMenu;
          if (!string.IsNullOrWhiteSpace(colName)) {
            ITable contextMenuTable = Model.Config.getTable(colName);
            if (contextMenuTable == null) {
              DCore.Log.WriteError("Requested Column-ContextMenu '" + colName + "' not found in Dialogs.xml.");
            } else {
              Presenter.MenuCallbacks.AddContextMenu(contextMenuTable, contextMenuHandler);
            }
          }
        }

        LoadSettingsMenu();
        // Columns are put in the configured order but the view mode is left alone, since there are
        // no rows yet. A stored user profile file is then applied on top when profile mode is on.
        UserProfile_LoadDefault(false);

        if (DCore.UserProfileMode) {
          BelteDor.UserProfile.UserProfile.TLV_Apply_UserProfile(this, DCore.UserProfileFileName);
        }

        EventAdapter = new TreeListViewEventAdapter(this);

        // In async mode DataLoaded only starts a timer and returns, so the sidebar wiring below
        // runs before any load step has run. In sync mode every step has finished by this point.
        SetLoadSteps();
        if (DCore.AsyncModeDialog) {
          this.DataLoaded();
        } else {
          this.DataLoadedSync();
        }
        bool bSideBar = false;
        // A missing or unparseable SideBar option counts as false and hides the left menu panel.
        // When it is true, the buttons are wired and the sidebar starts collapsed until
        // BTNLeftMenuShow_Click shows it.
        if (bool.TryParse(Model.Config.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2(@"SideBar"), out bSideBar) && bSideBar) {
          this.BTN_EXPAND_ALL.Click += Presenter.BTN_EXPAND_ALL_Click;
          this.BTN_COLLAPSE_ALL.Click += Presenter.BTN_COLLAPSE_ALL_Click;
          this.BTN_SELECT_ALL.Click += Presenter.BTN_SELECT_ALL_Click;
          this.BTN_DESELECT.Click += Presenter.BTN_DESELECT_Click;
          this.BTN_CLEARFILTERS.Click += Presenter.BTN_CLEARFILTERS_Click;
          this.BTN_EXPORT_ALL.Click += SerializeDataModel;
          this.BTN_VIEW_ALL.Click += ShowSelectedDataModel;

          this.MENU_Settings.ItemClick += MENU_Settings_Click;

          this.SIDEBAR.Visibility = System.Windows.Visibility.Collapsed;
        } else {
          this.pnlLeftMenu.Visibility = System.Windows.Visibility.Collapsed;
        }

      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Setting null again causes no further change, so this handler does not run in a loop.
    /// </summary>
    private void FenraTraTreeListViewContextMenu_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e) {
      ((RadContextMenu)sender).DataContext = null;
    }
    /// <summary>
    /// Builds the header background gradient from the HeaderBackGroundStyles table, then finds the
    /// grid's scroll bars in its template and gives them to the presenter.
    /// </summary>
    public override void OnApplyTemplate() {
      try {
        DCore.Log?.WriteDebug("");
        ITable headerGradientStyles = Model.Config?.TableCollection?.getItemByName(@"HeaderBackGroundStyles");
        if (headerGradientStyles != null) {
          GradientStopCollection gradientStopCollection = new GradientStopCollection();
          // Each row gives one gradient stop. A row with an empty Offset or Color is skipped, and
          // a color the converter rejects is logged and skipped. For example Offset "0.5" with
          // Color "FF0000" becomes a stop at 0.5 with color "#FF0000".
          foreach (IFieldCollection row in headerGradientStyles.FieldCollectionTable) {
            string offset = row.getItemByName2(@"Offset");
            string color = row.getItemByName2(@"Color");
            double offsetDouble = 0.0 ;
            if (!string.IsNullOrEmpty(offset) && !string.IsNullOrEmpty(color)) {
              try {
                // If the parse fails, the offset stays 0.0. The parse uses the current culture, so
                // the decimal separator depends on the machine settings.
                Double.TryParse(offset, out  offsetDouble);
                if(!color.StartsWith(@"#")) {
                  color = @"#" + color;
                }
                GradientStop gradientStop = new GradientStop((Color)ColorConverter.ConvertFromString(color), offsetDouble);
                gradientStopCollection.Add(gradientStop);
              } catch (Exception e) {
                DCore.Log?.WriteError(e.ToString());
              }
            }
          }
          // The shared header brush is changed only when at least one stop was parsed, so an empty
          // or invalid table keeps the default gradient.
          if (gradientStopCollection.Count > 0) {
            ((LinearGradientBrush) Presenter.TLVstyles[@"FenraTra_HeaderCellBackground"]).GradientStops = gradientStopCollection;
          }
        }
        // The template is applied first so that FindName can find the scroll viewer part inside
        // it.
        this.m_TreeListViewControl.ApplyTemplate();
        GridViewScrollViewer scrollViewer = (m_TreeListViewControl.Template?.FindName(@"PART_ItemsScrollViewer", m_TreeListViewControl)) as GridViewScrollViewer;
        scrollViewer.ApplyTemplate();

        if (scrollViewer != null) {
          // The presenter gets both scroll bars and listens to horizontal scrolling and to mouse
          // presses on the vertical bar.
          this.Presenter.VerticalScrollBar = scrollViewer.Template.FindName(@"PART_VerticalScrollBar", scrollViewer) as ScrollBar;
          this.Presenter.HorizontalScrollBar = scrollViewer.Template.FindName(@"PART_HorizontalScrollBar", scrollViewer) as ScrollBar;

          if (Presenter.HorizontalScrollBar != null) {
            Presenter.HorizontalScrollBar.Scroll += Presenter.HorizontalScrollBar_Scroll;
          }
          if (Presenter.VerticalScrollBar != null) {
            Presenter.VerticalScrollBar.PreviewMouseLeftButtonDown += Presenter.VerticalScrollBar_PreviewMouseLeftButtonDown;
          }
          if (Presenter.VerticalScrollBar != null) {
            Presenter.VerticalScrollBar.PreviewMouseLeftButtonUp += Presenter.VerticalScrollBar_PreviewMouseLeftButtonUp;
          }
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Registers each image twice: as an ImageBrush under its file name and as a BitmapImage under
    /// "URI_" plus the file name. A file that is missing or fails to load is logged as skipped.
    /// </summary>
    private void LoadImages() {
      List<string> files = new List<string>();
      files.Add("Activate_transparent_16x16.png");
      files.Add("RemoveLocalFiles_transparent_16x16.png");
      files.Add("Rename_transparent_16x16.png");
      files.Add("UserProfiles_transparent_16x16.png");
      files.Add("UserProfile_transparent_19x35.png");
      files.Add("Add_transparent_16x16.png");
      files.Add("Undo_transparent_16x16.png");
      files.Add("SelectAll_transparent_19x35.png");
      files.Add("UnselectAll_transparent_19x35.png");
      files.Add("CollapseAll_transparent_19x35.png");
      files.Add("ExpandAll_transparent_19x35.png");
      files.Add("RemoveFilter_transparent_19x35.png");
      files.Add("DataExport_transparent_20x20.png");
      files.Add("ViewFileInfo_transparent_20x20.png");

      // If neither variable is set, rootDir is null and Path.Combine throws ArgumentNullException
      // outside the loop's try block. InitTreeListView then catches it.
      string rootDir = Environment.GetEnvironmentVariable("FenraTraRootDir");
      if (string.IsNullOrEmpty(rootDir)) {
        rootDir = Environment.GetEnvironmentVariable("fenraTraRootDir");
      }
      string imagePath = Path.Combine(rootDir, @"Graphics\");
      for (int i = 0; i < files.Count; i++) {
        try {
          if (!System.IO.File.Exists(imagePath + files[i])) {
            DCore.Log?.WriteWarning(imagePath + files[i] + " skipped");
            continue;
          }
          var resource = new System.Windows.Media.ImageBrush();
          resource.ImageSource = new BitmapImage(new Uri(imagePath + files[i], UriKind.Absolute));
          resource.Stretch = System.Windows.Media.Stretch.None;
          // The key is just the file name, for example "Undo_transparent_16x16.png". Adding a key
          // that already exists throws, so a second call on the same instance logs every image as
          // skipped.
          this.Resources.Add(System.IO.Path.GetFileName(imagePath + files[i]), resource);

          BitmapImage uriImage = new BitmapImage();
          uriImage.BeginInit();
          uriImage.UriSource = new Uri(imagePath + files[i], UriKind.Absolute);
          uriImage.EndInit();
          // LoadSettingsMenu uses "URI_Undo_transparent_16x16.png" as the reset-profiles icon.
          this.Resources.Add(@"URI_" + System.IO.Path.GetFileName(imagePath + files[i]), uriImage);

        } catch (Exception) {
          DCore.Log?.WriteWarning(imagePath + files[i] + " skipped");
        }
      }
    }
    /// <summary>
    /// Refreshes either every row (when pInput is null) or only the row of pInput, on the UI
    /// thread. Dispatcher.Invoke waits until that work is done.
    /// </summary>
    public void Refresh(IXPlmDocument pInput = null, List<string> refreshCallingMethods = null, IXPlmDocument callbackOutput = null) {
      if (pInput == null) {
        Dispatcher.Invoke(() => {
          Presenter.RefreshRows(refreshCallingMethods, callbackOutput);
        });
      } else {
        Dispatcher.Invoke(() => {
          Presenter.RefreshRow(pInput, refreshCallingMethods, callbackOutput);
        });
      }
      // Counts the failed checks shown as icons in each row and keeps the highest count. For rows
      // with 1, 4 and 2 icons, the check column is sized for 4.
      int maxFailedCheckInstrcutionCounter = 0;
      foreach (var rowData in Model.FlatContent) {
        int count = rowData.Value.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList().Count;
        if (count > maxFailedCheckInstrcutionCounter) {
          maxFailedCheckInstrcutionCounter = count;
        }
      }
      CalculateColumnsWidth(maxFailedCheckInstrcutionCounter);
    }
    public object GetControl() {
      return this;
    }
    /// <summary>
    /// Runs the steps already chosen again, always through the timer loader, whatever
    /// AsyncModeDialog says.
    /// </summary>
    public void ReloadTreeListView() {
      Dispatcher.Invoke(() => {
        DataLoaded();
      });
    }

    #region TreeListView old Init-Methods for Backward Compatibility
    [Obsolete]
    public FenraTraUITreeListView(): this (true) {

    }
    /// <summary>
    /// Builds a new Core from the old core's parameter list and passes that list on as the
    /// configuration.
    /// </summary>
    [Obsolete]
    public void InitTreeListView(ref CDialogCore core, ref IXPlmDocument contentDocuments, string workspace) {
      Core newCore = new Core();
      newCore.SetProperties(core.ConfigParameterList);
      this.InitTreeListView(newCore, core.ConfigParameterList, contentDocuments);
    }

    [Obsolete("Use method DataLoaded instead")]
    public void m_TreeListViewControl_DataLoaded(object sender, EventArgs e) {
      DataLoaded();
    }

    [Obsolete("Use method DataLoaded instead")]
    public void m_TreeListViewControl_DataLoaded_WS(object sender, EventArgs e) {
      DataLoaded();
    }

    #endregion 

    /// <summary>
    /// Changing between tree and flat list removes all column filters. ItemsSource is then bound to
    /// the matching model collection, the first item is selected, activated global hide filters are
    /// applied again, and the status bar count is updated.
    /// </summary>
    public void SetViewModel(bool isTreeListMode) {
      DCore.Log?.WriteDebug("");
      //Remove Filter Buttons and Reset Filters
      foreach (GridViewColumn column in m_TreeListViewControl.Columns) {
        // The type is checked by name. Filter image columns get both the base ClearFilters and
        // their own; every other column is cleared by the presenter.
        if (column.GetType().Name == @"FilterImageColumn") {
          column.ClearFilters();
          ((TreeFilter.FilterImageColumn)column).ClearFilters();
        } else {
          Presenter.ClearColumnFilter(column);
        }
      }

      Binding tree = new Binding(@"RowsTreeList");
      Binding list = new Binding(@"RowsList");
      if (isTreeListMode) {
        this.m_TreeListViewControl.SetBinding(RadTreeListView.ItemsSourceProperty, tree);
        // Raising the change tells the new binding to read the collection now.
        Model.OnPropertyChanged(@"RowsTreeList");
      } else {
        this.m_TreeListViewControl.SetBinding(RadTreeListView.ItemsSourceProperty, list);
        Model.OnPropertyChanged(@"RowsList");
      }
      // This selection raises SelectionChanged. During load it is ignored because
      // IsTreeListViewInitilized is still false. Later, for example after a mode change from the
      // settings menu, it notifies outside listeners.
      if (m_TreeListViewControl.Items.Count > 0) {
        m_TreeListViewControl.SelectedItem = m_TreeListViewControl.Items[0];
      }

      foreach (KeyValuePair<string, GlobalHideFilter> globalHideFilter in Model.GlobalHideFilters) {
        if (globalHideFilter.Value.IsActivated) {
          Presenter.ProcessGlobalHideFilter(globalHideFilter.Key, true);
        }
      }
      Model.SetStatusBarCount();
    }
    public void EndEdit() {
      DCore.Log?.WriteDebug("");
      Presenter.EndEdit();
    }
    public void ExpandAllRowsAccordingToCriteria(ITable expandRowsCriteria) {
      Presenter.ExpandAllRowsAccordingToCriteria(expandRowsCriteria);
    }
    public void SetRowHighlightControllerAndStyles(ITable rowHighlightController, ITable rowHighlightStyles) {
      Presenter.SetRowHighlightControllerAndStyles(rowHighlightController, rowHighlightStyles);
    }
    public void SetContextMenuItems(ITable contextMenuItems) {
      Presenter.MenuCallbacks.AddContextMenu(contextMenuItems, null);
    }
    /// <summary>
    /// Selects the rows named by pInput. Each field collection in pInput is a path of model names,
    /// read from index Count down to 1. A pass at index i greater than 1 keeps the candidates whose
    /// file name without extension equals field i and whose parent's name equals field i-1. A pass
    /// that matches nothing leaves the candidates as they were. For example, the path [top, asm,
    /// bolt] first keeps rows named bolt whose parent is asm.
    /// </summary>
    public void SetSelectedItems(IFieldCollectionTable pInput) {
      // This return happens before the flag is set, so nothing needs to be reset.
      if (Model.Rows.Count == 0) {
        return;
      }
      // While this flag is true, the selection handler ignores the changes made below, including
      // the Clear.
      isCodeBehindSelection = true;

      if (pInput == null) {
        isCodeBehindSelection = false;
        return;
      }

      this.m_TreeListViewControl.SelectedItems.Clear();

      List<RowData> matchedRows = new List<RowData>();
      foreach (RowData row in Model.Rows) {
        IEnumerable<RowData> descendantData = GetDescendants(row);
        // The descendants are produced lazily, so the tree is walked again for each path in
        // pInput.
        foreach (CFieldCollection pathFields in pInput) {
          if (pathFields?.Count == 0) {
            continue;
          }
          IEnumerable<RowData> selectedRowsByName = descendantData;
          IEnumerable<RowData> matchingRows = null;
          for (int i = pathFields.Count; i >= 1; i--) {
            if (i > 1)
              matchingRows = (from x in selectedRowsByName where Path.GetFileNameWithoutExtension(x.ModelName) == pathFields[i].StringValue.ToLower() && Path.GetFileNameWithoutExtension(x.ParentRowData.ModelName) == pathFields[i - 1].StringValue.ToLower() select x).ToList();
            else
              matchingRows = (from x in selectedRowsByName where Path.GetFileNameWithoutExtension(x.ModelName) == pathFields[i].StringValue.ToLower() select x).ToList();
            if (matchingRows.Count() > 0)
              selectedRowsByName = matchingRows;
          }
          matchedRows.AddRange(selectedRowsByName);
        }
      }
      foreach (RowData rowSelected in matchedRows) {
        // A row can match several paths or sit under several roots, so the Contains check stops it
        // from being added twice.
        if (!this.m_TreeListViewControl.SelectedItems.Contains(rowSelected)) {
          this.m_TreeListViewControl.SelectedItems.Add(rowSelected);
        }
      }
      if (matchedRows.Count > 0) {
        this.m_TreeListViewControl.ScrollIntoView(matchedRows.First(), null);
      }
      // Set back to false on this exit and on the null-input exit above, so later user clicks
      // notify again.
      isCodeBehindSelection = false;
    }
    /// <summary>
    /// Walks the tree depth-first with a stack instead of recursion and yields the root first.
    /// Children are pushed in order, so the last child is visited first.
    /// </summary>
    public IEnumerable<RowData> GetDescendants(RowData root) {
      var nodes = new Stack<RowData>(new[] { root });
      while (nodes.Any()) {
        RowData node = nodes.Pop();
        yield return node;
        foreach (var n in node.Items)
          nodes.Push(n);
      }
    }
    /// <summary>
    /// Wraps the selected documents in a generic input document and gives each selected child
    /// document to GrubChildDocs, with the new document as target.
    /// </summary>
    public IXPlmDocument GetSelectedDocumentsBranch() {
      IXPlmDocument pInput = GetSelectedDocuments();
      IXPlmDocument branchDocument = MenuCallHelper.BuildGenericInputDocument(Model.Config, pInput, @"SAVEPREVIEW");
      foreach (IXPlmDocument document in pInput.Children) {
        MenuCallHelper.GrubChildDocs(branchDocument, document);
      }
      return branchDocument;
    }
    public IXPlmDocument GetModelModifiedDocuments() {
      return Model.ModelModifiedDocuments;
    }
    /// <summary>
    /// Collects the rows flagged WorkspaceModified, with one document per ModelFullName; the first
    /// row seen for a name wins. For example, two modified rows for the same full name give a
    /// single child.
    /// </summary>
    public IXPlmDocument GetWorkspaceModifiedDocuments() {
      Dictionary<string, IXPlmDocument> dictFenraTraDoc = new Dictionary<string, IXPlmDocument>();
      foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
        if (pair.Value.WorkspaceModified && !dictFenraTraDoc.ContainsKey(pair.Value.ModelFullName)) {
          dictFenraTraDoc.Add(pair.Value.ModelFullName, pair.Key);
        }
      }
      IXPlmDocument wsModifiedFenratraDoc = new CXPlmDocumentClass {
        ParameterList = new CParameterListClass(),
        Children = new CXPlmDocumentCollectionClass()
      };
      foreach (KeyValuePair<string, IXPlmDocument> kvp in dictFenraTraDoc) {
        wsModifiedFenratraDoc.Children.Add(kvp.Value);
      }
      return wsModifiedFenratraDoc;
    }
    /// <summary>
    /// Walks whichever collection ItemsSource is bound to at the moment, tree roots or flat list,
    /// so the view mode decides where the walk starts.
    /// </summary>
    public IXPlmDocumentCollection GetModifiedRows() {
      DCore.Log?.WriteDebug("");
      IXPlmDocumentCollection fenraTraDocCol = null;

      try {
        ObservableCollection<RowData> rows = (ObservableCollection<RowData>) this.m_TreeListViewControl.ItemsSource;
        // The collection is created only after the cast. If the cast throws, the error is logged
        // and null is returned.
        fenraTraDocCol = new CXPlmDocumentCollectionClass();
        Model.GetChildRowsModified(rows, ref fenraTraDocCol);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
      return fenraTraDocCol;
    }
    public void NovateModifiedBack(IXPlmDocument root) {
      Model.NovateModifiedBack(root);
    }
    public void resetRows() {
      DCore.Log?.WriteDebug("");
      Model.resetRows();
    }
    public void ReloadFenraTraCollaborationData(IStructure reloadModelFullNameList) {
      DCore.Log?.WriteDebug("");
      Model.ReloadFenraTraCollaborationData(reloadModelFullNameList);
    }
    /// <summary>
    /// Sizes the CheckInstructions column for n icons as 21n+3, rounded up to an even number. For
    /// example, n=3 gives 66 and n=4 gives 87, which becomes 88. Counts of 2 or less get 44. The
    /// option DisableCalculateColumnsWidth set to "true" or "1" (trimmed, any case) turns this off.
    /// </summary>
    public void CalculateColumnsWidth(int maxFailedCheckInstrcutionCounter) {
      DCore.Log?.WriteDebug("");
      string disableCalculateColumnsWidth = Model?.Config?.getStructure(DCore.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2(@"DisableCalculateColumnsWidth")?.Trim()?.ToLower();
      if (disableCalculateColumnsWidth == @"true" || disableCalculateColumnsWidth == @"1") {
        return;
      }
      foreach (GridViewColumn column in m_TreeListViewControl.Columns) {
        if (column.UniqueName == "CheckInstructions") {
          if (maxFailedCheckInstrcutionCounter > 2) {
            int columnWidth = maxFailedCheckInstrcutionCounter * 20 + maxFailedCheckInstrcutionCounter + 3;
            // Invoke at Background priority waits until the dispatcher has done higher-priority
            // work, then sets the width.
            if (columnWidth % 2 == 0)
              column.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => column.Width = columnWidth));
            else
              column.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => column.Width = columnWidth + 1));
          } else {
            column.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => column.Width = 44.0));
          }
          // Only the first column with this unique name is changed.
          break;
        }
      }
    }
    #endregion
    #region Events
    #region Context-Menu
    internal void FenraTraTreeListViewContextMenu_ItemClick_Notify() {
      ActiveXMenuCallNotify?.Invoke(this, GetSelectedDocuments());
    }
    /// <summary>
    /// Builds the callback input from the current selection, writes the clicked item's
    /// CallbackParameter into its parameter list, and runs the item's callback.
    /// </summary>
    internal void FenraTraTreeListViewContextMenu_ItemClick(object sender, Telerik.Windows.RadRoutedEventArgs e) {
      RadMenuItem menuItem = (RadMenuItem)e.OriginalSource;
      FenraTraContextMenuItem contextMenuItem = menuItem.DataContext as FenraTraContextMenuItem;
      
      IXPlmDocument pInput = GetSelectedDocuments();
      IXPlmDocument callbackInput = MenuCallHelper.BuildGenericInputDocument(Model.Config, pInput, @"SAVEPREVIEW");
      CFieldClass cFieldClass = new CFieldClass {
        Name = DCore.CDTNames.FieldName_CallbackParameter,
        Value = contextMenuItem.CallbackParameter
      };
      IField cField = cFieldClass;
      callbackInput.ParameterList.FieldCollection.Update2(cField);

      MenuCallbacks.ExcecuteClick(contextMenuItem, callbackInput);
    }
    /// <summary>
    /// Handles keyboard shortcuts by searching every registered context menu for an item that
    /// matches the command name and text. The break only ends the loop over the current menu. The
    /// search goes on in the next menu, so a match there runs its item as well. The found item is
    /// reset after each run so the next menu's search starts empty.
    /// </summary>
    internal void ContextMenu_KeyboardCommandHandler(object sender, ExecutedRoutedEventArgs e) {
      string commandName = ((RoutedUICommand) e.Command).Name;
      string commandText = ((RoutedUICommand) e.Command).Text;
      FenraTraContextMenuItem contextMenuItemFound = null;
      foreach (var outer in MenuCallbacks.ContextMenus) {
        foreach (FenraTraContextMenuItem item in outer.Value) {
          MenuCallHelper.FindContextMenuItem(item, ref contextMenuItemFound, commandName, commandText);
          if (contextMenuItemFound != null) {
            IXPlmDocument pInput = GetSelectedDocuments();
            IXPlmDocument callbackInput = MenuCallHelper.BuildGenericInputDocument(Model.Config, pInput, @"SAVEPREVIEW");
            MenuCallbacks.ExcecuteClick(contextMenuItemFound, callbackInput);
            contextMenuItemFound = null;
            break;
          }
        }
      }
    }
    /// <summary>
    /// Chooses the menu for what was right-clicked. A row gets the main menu, a column header gets
    /// that column's menu, and anything else keeps a disabled "..." entry. The items are then
    /// filtered by the selection conditions.
    /// </summary>
    internal void FenraTraTreeListViewContextMenu_Opening(object sender, RoutedEventArgs e) {
      DCore.Log?.WriteDebug("");

      GridViewRow gridRow = FenraTraTreeListViewContextMenu.GetClickedElement<GridViewRow>();
      GridViewHeaderCell header = FenraTraTreeListViewContextMenu.GetClickedElement<GridViewHeaderCell>();

      ObservableCollection<FenraTraContextMenuItem> MenuItemSource = new ObservableCollection<FenraTraContextMenuItem>();
      MenuItemSource.Add(new FenraTraContextMenuItem {
        IsEnabled = false,
        Text = new TextBlock { Text = "..." },
        CallbackConditions = new List<ConditionItem>() { new ConditionItem(ConditionType.EMPTY) }
      });

      // With no selection the clicked row is selected. With exactly one selected row, the clicked
      // row replaces it. With several, they are kept only if the clicked row's ModelName is among
      // them; otherwise the clicked row is selected alone. A row added in the first case also
      // passes the second check, which selects it again.
      if (gridRow != null) {
        if (this.m_TreeListViewControl.SelectedItems.Count == 0) {
          this.m_TreeListViewControl.SelectedItems.Add(gridRow.DataContext);
        }
        if (this.m_TreeListViewControl.SelectedItems.Count == 1) {
          this.m_TreeListViewControl.SelectedItem = gridRow.DataContext;
        }
        if (this.m_TreeListViewControl.SelectedItems.Count > 1) {
          bool isClickedRowSelected = false;
          foreach (RowData rD in this.m_TreeListViewControl.SelectedItems) {
            // Rows are compared by ModelName, not by reference, so another row with the same model
            // name counts as already selected.
            if (rD.ModelName == ((RowData) gridRow.DataContext).ModelName) {
              isClickedRowSelected = true;
              break;
            }
          }
          // Selektion neu setzen wenn das event nicht auf einem CR kommt das vorher markiert war
          if (!isClickedRowSelected) {
            this.m_TreeListViewControl.SelectedItem = gridRow.DataContext;
          }
        }
        if (!MenuCallbacks.ContextMenus.ContainsKey(DCore.CDTNames.TableName_ContextMenuItems_TreeListView)) {
          DCore.Log?.WriteWarning(@"!MenuCallbacks.ContextMenus.ContainsKey(dCore.CDTNames.TableName_ContextMenuItems)");
          // Returning here leaves the menu's ItemsSource as it was before, because nothing is
          // assigned.
          return;
        }
        MenuItemSource = MenuCallbacks.ContextMenus[DCore.CDTNames.TableName_ContextMenuItems_TreeListView];
      }
      if (header != null) {
        // The column is found by comparing its Caption with the header text. The column's menu is
        // used only when exactly one column matches; a column without a registered menu shows the
        // placeholder.
        List<ColumnData> matchingColumns = Model.ColumnDataList.Where(x => x.Caption == (string) ((GridViewColumn) header.DataColumn).Header).ToList();
        if (matchingColumns.Count == 1) {
          if (MenuCallbacks.ContextMenus.ContainsKey(matchingColumns.First().ColumnContextMenu)) {
            MenuItemSource = MenuCallbacks.ContextMenus[matchingColumns.First().ColumnContextMenu];
          }  else {
            MenuItemSource = new ObservableCollection<FenraTraContextMenuItem>();
            MenuItemSource.Add(new FenraTraContextMenuItem {
              IsEnabled = false,
              Text = new TextBlock { Text = "..." },
              CallbackConditions = new List<ConditionItem>() { new ConditionItem(ConditionType.EMPTY) }
            });
          }
        }
      }

      IList<ConditionItem> selectionConditions = GetSelectionConditions();
      if (selectionConditions != null) {
        // Header clicks pass a null row, because gridRow is null then.
        MenuItemSource = ConditionController.GetConditionContextMenu(MenuItemSource, selectionConditions.ToList(), DCore, (RowData) gridRow?.DataContext);
      }
      FenraTraTreeListViewContextMenu.ItemsSource = MenuItemSource;
      FenraTraTreeListViewContextMenu.Items.Refresh();
    }
    /// <summary>
    /// Gives the same condition-filtered main menu for a given row without opening the UI menu. If
    /// the main menu was never registered, it returns an empty collection.
    /// </summary>
    public ObservableCollection<FenraTraContextMenuItem> ExportFenraTraTreeListViewContextMenu(RowData rowData) {
      IList<ConditionItem> selectionConditions = GetSelectionConditions();
      if (!MenuCallbacks.ContextMenus.ContainsKey(DCore.CDTNames.TableName_ContextMenuItems_TreeListView)) {
        DCore.Log?.WriteWarning("!MenuCallbacks.ContextMenus.ContainsKey(dCore.CDTNames.TableName_ContextMenuItems_SavePreview)");

        return new ObservableCollection<FenraTraContextMenuItem>();
      }
      return ConditionController.GetConditionContextMenu(MenuCallbacks.ContextMenus[DCore.CDTNames.TableName_ContextMenuItems_TreeListView], selectionConditions.ToList(), DCore, rowData);
    }
    /// <summary>
    /// Returns a list with one condition: SINGLESELECT for one row, MULTISELECT for several,
    /// NOSELECT for none. Returns null if reading the selection throws.
    /// </summary>
    public IList<ConditionItem> GetSelectionConditions() {
      List<ConditionItem> items = new List<ConditionItem>();
      try {
        if (this.m_TreeListViewControl.SelectedItems.Count == 1) {
          items.Add(new ConditionItem(ConditionType.SINGLESELECT));
        } else if (this.m_TreeListViewControl.SelectedItems.Count > 1) {
          items.Add(new ConditionItem(ConditionType.MULTISELECT));
        } else {
          items.Add(new ConditionItem(ConditionType.NOSELECT));
        }
        return items;
      } catch (System.Exception) {
        return null;
      }
    }
    #endregion
    #region Listener
    /// <summary>
    /// RemovedItems and AddedItems hold the last selection event seen, so an identical event that
    /// follows can be dropped.
    /// </summary>
    private ReadOnlyCollection<object> RemovedItems {
      get;
      set;
    }
    private ReadOnlyCollection<object> AddedItems {
      get;
      set;
    }
    private bool isCodeBehindSelection {
      get;
      set;
    }
    /// <summary>
    /// The built-in sort is cancelled for any column whose unique name contains "Decimal"
    /// (case-sensitive), and the model sorts those columns itself.
    /// </summary>
    public void m_TreeListViewControl_Sorting(object sender, GridViewSortingEventArgs e) {
      DCore.Log?.WriteDebug("");

      if (e.Column.UniqueName.Contains("Decimal")) {
        e.Cancel = true;
        Model.PerformCustomStringSort();
      }
    }
    public void m_TreeListViewControl_WorkspaceModifiedCheckBoxClick(object sender, RoutedEventArgs e) {
    }
    #region Control Events
    private void m_TreeListViewControl_BeginningEdit(object sender, GridViewBeginningEditRoutedEventArgs e) {
      // Rows flagged IsNoEditFlag cannot be edited. The centering below still runs when the edit
      // is cancelled.
      if (e.Row.Item is RowData && (e.Row.Item as RowData).IsNoEditFlag) {
        e.Cancel = true;
      }
      if (e.Cell.Content.GetType() == typeof(GridViewCheckBox)) {
        e.Cell.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
      }
    }
    /// <summary>
    /// Fills the distinct values shown in a column's filter list. Combo box columns are matched to
    /// their column definition by Tag equal to RowID. Dynamic ones gather unique ids from every
    /// document's options table, and static ones use the IDs of the column's items. Every other
    /// column gathers the unique non-blank backup texts. An empty string is always added last so
    /// that blank can be picked.
    /// </summary>
    private void m_TreeListViewControl_DistinctValuesLoading(object sender, GridViewDistinctValuesLoadingEventArgs e) {
      DCore.Log?.WriteDebug("");
      if (e.Column.GetType().Name == @"GridViewComboBoxColumn") {
        List<ColumnData> matchingColumns = Model.ColumnDataList.Where(x => x.RowID == (string) e.Column.Tag).ToList();
        if (matchingColumns.Count == 1) {
          ColumnData columnData = matchingColumns.First();
          switch (columnData.ColumnType.ToUpper()) {
            case @"DYNAMICCOMBOBOX": {
                List<string> d = new List<string>();
                foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
                  ITable ds = pair.Key.ParameterList.getTable(columnData.ComboboxOptions);
                  if (ds != null) {
                    foreach (IFieldCollection t in ds.FieldCollectionTable) {
                      // The id is read as "id", then "Id", then "ID"; the first non-blank one is
                      // used.
                      string id = t.getItemByName2(@"id");
                      if (string.IsNullOrWhiteSpace(id)) {
                        id = t.getItemByName2(@"Id");
                      }
                      if (string.IsNullOrWhiteSpace(id)) {
                        id = t.getItemByName2(@"ID");
                      }
                      if (!string.IsNullOrWhiteSpace(id))
                        if (!d.Contains(id)) {
                          d.Add(id);
                        }
                    }
                  }
                }
                e.ItemsSource = d;
                break;
              }
            case @"COMBOBOX": {
                GridViewComboBoxColumn comboBoxColumn = e.Column as GridViewComboBoxColumn;
                if (comboBoxColumn != null) {
                  List<string> d = new List<string>(((List<ComboboxItem>) comboBoxColumn.ItemsSource).Select(x => x.ID)).ToList();
                  e.ItemsSource = d;
                }
                break;
              }
          }
        }
      } else {
        List<string> d = new List<string>();
        foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
          // The column's position in ColumnDataList is also its index into each row's TextBackups.
          int iCol = Model.ColumnDataList.FindIndex(p => { return (e.Column.Tag.ToString() == p.RowID); });
          string t = pair.Value.TextBackups[iCol];
          if (!string.IsNullOrWhiteSpace(t) && !d.Contains(t)) {
            d.Add(t);
          }
        }
        e.ItemsSource = d;
      }
      ((List<string>) e.ItemsSource).Add(string.Empty); // adding blank/empty string item to the list
    }
    /// <summary>
    /// In flat list mode rows cannot expand, so the expansion is cancelled. Two actions are queued
    /// at ContextIdle priority, which runs after layout and rendering. The first gives the control
    /// a slightly changed fixed width, and the second sets Width back to NaN so it sizes to its
    /// container again.
    /// </summary>
    private void m_TreeListViewControl_RowIsExpandedChanging(object sender, RowCancelEventArgs e) {
      if (!Model.IsTreeListMode) {
        e.Cancel = true;
        Dispatcher.BeginInvoke(new Action(() => {
          // Work around to fix that the tree list view does not repaint itself
          Width = ActualWidth + 0.001;
          Width = ActualWidth - 0.001;
        }), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
        Dispatcher.BeginInvoke(new Action(() => {
          this.Width = Double.NaN;
        }), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
      }
    }
    /// <summary>
    /// Raises EditEnded with the document of the selected row, and only when there is a subscriber.
    /// </summary>
    private void m_TreeListViewControl_CellEditEnded(object sender, GridViewCellEditEndedEventArgs e) { 
      DCore.Log?.WriteDebug("");
     RowData row = this.m_TreeListViewControl.SelectedItem as RowData; 
      if (row != null && EditEnded != null) {
        EditEndedEventArgs eventArgs = new EditEndedEventArgs(row.CurrentDocument);
        EditEnded(sender, eventArgs);
      }
    }
    /// <summary>
    /// Notifies outside listeners only for user changes after loading. It drops events raised while
    /// code is selecting rows, events seen before initialization, an event that repeats the last
    /// one exactly, and events that only deselect. For example, clicking row B while A is selected
    /// gives Removed [A] and Added [B], which is passed on.
    /// </summary>
    private void m_TreeListViewControl_SelectionChanged(object sender, SelectionChangeEventArgs e) {
      DCore.Log?.WriteDebug("");

      if (isCodeBehindSelection) {
        return;
      }
      if (IsTreeListViewInitilized == false) {
        return;
      }
      if (RemovedItems != null && AddedItems != null) {
        if (RemovedItems.SequenceEqual(e.RemovedItems) && AddedItems.SequenceEqual(e.AddedItems)) {
          return;
        }
      }
      // These are stored before the deselect-only check, so a deselect event that comes again
      // right away is dropped as a repeat.
      RemovedItems = e.RemovedItems;
      AddedItems = e.AddedItems;

      if (e.RemovedItems.Count > 0 && e.AddedItems.Count == 0) {
        return;
      }
      ExternalApplicationSelectionChangedNotify();
    }
    private void m_TreeListViewControl_ColumnReordering(object sender, ColumnReorderingEventArgs e) {
      // When the moved column is at display index 0, its DisplayIndex is set to the index of any
      // later column whose Header equals its own. With no such column, it stays where it is.
      if (e.Column.DisplayIndex == 0) {
        for (int i = 1; i < m_TreeListViewControl.Columns.Count; i++) {
          if (e.Column.Header == m_TreeListViewControl.Columns[i].Header) {
            e.Column.DisplayIndex = i;
          }
        }
      }
    }
    private void m_TreeListViewControl_ColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e) {
      try {
        // Columns marked not resizable keep their width.
        if (e.Column.IsResizable == false) {
          e.Cancel = true;
        }
      } catch (Exception ex) {
        DCore.Log?.WriteError(ex.ToString());
      }
    }
    #endregion
    #endregion
    #endregion
    #region Helper
    /// <summary>
    /// Runs the load steps one per tick of a 1 ms DispatcherTimer on the UI thread, so the
    /// dispatcher can update the status bar between steps. The timer stops when the index goes past
    /// the last step. Calling this again while a load is running starts a second, separate timer
    /// over the same steps.
    /// </summary>
    public void DataLoaded() {
      DCore.Log?.WriteDebug("");
      if (DCore.PLMUser == null) {
        DCore.GetPLMUser();
      }
      int stepCounter = 0;
      DispatcherTimer timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(1)};
      timer.Tick += (sender, e)=> {
        // stepCounter is captured by the lambda and goes up once per tick; ElementAtOrDefault
        // gives null after the last step, which ends the run.
        Action step = loadSteps.ElementAtOrDefault(stepCounter++);
        if (step == null) {
          timer.Stop();
          return;
        }
        step();
      };
      timer.Start();
    }
    /// <summary>
    /// Runs every step at once on the calling thread, showing each delegate's method name on the
    /// splash screen, for example "CreateViewModel". SplashScreen must not be null here.
    /// </summary>
    public void DataLoadedSync() {
      DCore.Log?.WriteDebug("");
      if (DCore.PLMUser == null) {
        DCore.GetPLMUser();
      }
      foreach (var step in loadSteps) {
        DCore.SplashScreen.SetText(step.Method.Name);
        step();
      }
    }
    
    /// <summary>
    /// Marks the presenter busy and sets the progress range to the model count before any other
    /// step.
    /// </summary>
    private void InitDataLoaded() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath(@"Initialize ViewModel");
        Presenter.SetBuisy(true);
        Presenter.Statusbar?.SetMaximum(Model.ModelCount);
        Presenter.Statusbar?.SetValue(1);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Before the model is built, the optional BeforeDataLoadedUserExit setting "part0@part1" is
    /// split on "@" and both parts are passed to RunMacro2. A setting without "@" makes methods[1]
    /// throw; the inner catch logs it and the view model is still created.
    /// </summary>
    private void CreateViewModel() {
      DCore.Log?.WriteInfo("");
      try {
        if (Presenter.OptionsCollection != null) {
          IField field = Presenter.OptionsCollection.getItemByName("BeforeDataLoadedUserExit");
          if (field != null && !string.IsNullOrWhiteSpace(field.StringValue)) {
            // Passed by ref through a local variable, so if the macro replaces it,
            // Model.ContentDataSourceFENRATRA does not change.
            IXPlmDocument pInput = Model.ContentDataSourceFENRATRA;
            IXPlmDocument pOut = new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };
            string[] methods = field.StringValue.Split(new[] { @"@" }, StringSplitOptions.RemoveEmptyEntries);
            try {
              DCore.FenraTraUtils.RunMacro2(methods[0], methods[1], ref pInput, ref pOut);
            } catch (Exception e) {
              DCore.Log?.WriteError(@"BeforeDataLoadedUserExit" + Environment.NewLine + e.ToString());
            }
          }
        }
        Presenter.Statusbar?.SetPath("Create ViewModel");
        Model.CreateViewModel(this);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    private void CreateTwinCollections() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Create TwinCollections");

        // One counter, passed by ref, is shared by every row, so TwinCollectorDotNET can keep it
        // going across rows.
        double index = 0;
        Presenter.Statusbar?.SetMaximum(Model.ModelCount);
        Presenter.Statusbar?.SetValue(0);
        foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
          Model.TwinCollectorDotNET(pair.Value, ref index );
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// The GetMetadata option decides the fetch. Only "all" (any case) loads metadata for all
    /// content, with the optional pre- and post-action exits. "none", "modified", any other value
    /// or a missing field do nothing.
    /// </summary>
    private void ReadMetaData() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Read MetaData");

        if (Model.Config != null && Presenter.OptionsCollection != null) {
          IField field = Presenter.OptionsCollection.getItemByName("GetMetadata");
          IField preActionField = Presenter.OptionsCollection.getItemByName("GetMetadataPreActionUserExit");
          IField postActionField = Presenter.OptionsCollection.getItemByName("GetMetadataPostActionUserExit");
          string fieldPre = string.Empty;
          string fieldPost = string.Empty;
          if (preActionField != null) {
            fieldPre = preActionField.StringValue;
          }
          if (postActionField != null) {
            fieldPost = postActionField.StringValue;
          }
          if (field != null) {
            switch (field.StringValue.ToLower()) {
              case @"none":
                break;
              case @"modified":
                break;
              case @"all":
                MenuCallbacks.MetadataForAll(Model.ContentDataSourceFENRATRA, Model.Config, fieldPre, fieldPost);
                break;
            }
          }
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Save-preview step: each row takes its model-modified state from its check results under the
    /// SaveMode option. Meanwhile the highest count of failed checks shown as icons is tracked to
    /// size the check column.
    /// </summary>
    private void TransferModelModified() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Transfer ModelModified");
        int maxFailedCheckInstrcutionCounter = 0;
        double index = 0;
        Presenter.Statusbar?.SetMaximum(Model.ModelCount);
        Presenter.Statusbar?.SetValue(0);

        string SaveMode = Model?.Config?.getStructure(DCore.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2(@"SaveMode");
        foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
          index++;
          Presenter.Statusbar?.SetValue(index);
          RowData row = pair.Value;
          row.TransferModelModifiedByCheckInstructionResult(SaveMode);
          int maxFailedCheckInstrcutionCounterRow = row.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList().Count;
          if (maxFailedCheckInstrcutionCounterRow > maxFailedCheckInstrcutionCounter) {
            maxFailedCheckInstrcutionCounter = maxFailedCheckInstrcutionCounterRow;
          }
        }
        CalculateColumnsWidth(maxFailedCheckInstrcutionCounter);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Workspace step: runs every row's check instructions, updates progress, and sizes the check
    /// column by the highest count of icons shown.
    /// </summary>
    private void ExecuteAllCheckInstructions() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Transfer CheckInstructions");
        int maxFailedCheckInstrcutionCounter = 0;
        double index = 0;
        Presenter.Statusbar?.SetMaximum(Model.ModelCount);
        Presenter.Statusbar?.SetValue(0);
        foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
          index++;
          Presenter.Statusbar?.SetValue(index);
          RowData row = pair.Value;
          row.ExecuteAllCheckInstructions(true);
          int maxFailedCheckInstrcutionCounterRow = row.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList().Count;
          if (maxFailedCheckInstrcutionCounterRow > maxFailedCheckInstrcutionCounter) {
            maxFailedCheckInstrcutionCounter = maxFailedCheckInstrcutionCounterRow;
          }
        }
        CalculateColumnsWidth(maxFailedCheckInstrcutionCounter);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Tells the presenter which view mode to use, binds each row's expansion two-way to its
    /// IsExpanded property, and opens the first root row before binding ItemsSource through
    /// SetViewModel.
    /// </summary>
    private void BindViewModel() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Bind ViewModel");
        Presenter.SetTreeListMode();

        this.m_TreeListViewControl.IsExpandedBinding = new Binding("IsExpanded");
        this.m_TreeListViewControl.IsExpandedBinding.Mode = BindingMode.TwoWay;

        if (Model.Rows.Count > 0) {
          Model.Rows[0].IsExpanded = true;
        }

        SetViewModel(Model.IsTreeListMode);
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    private void AutoExpandToBeSavedItems() {
      DCore.Log?.WriteInfo("");
      try {
        if (Presenter.OptionsCollection != null) {
          IField autoExpandToBeSavedItems = Presenter.OptionsCollection.getItemByName("AutoExpandToBeSavedItems");
          if (autoExpandToBeSavedItems != null) {
            // Works only when the option is "true" or "1" (any case) and the
            // AutoExpandRowsCriteria table exists.
            if (autoExpandToBeSavedItems.StringValue.ToLower() == "true" || autoExpandToBeSavedItems.StringValue.ToLower() == "1") {
              ITable expandRowsCriteria = Model.Config.TableCollection.getItemByName("AutoExpandRowsCriteria");
              if (expandRowsCriteria != null) {
                Presenter.Statusbar?.SetPath("Create ViewModel");
                ExpandAllRowsAccordingToCriteria(expandRowsCriteria);
              }
            }
          }
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// Locks the model-modified documents when AutoLock parses as true and exactly one PLM
    /// connector is present. bool.TryParse does not accept "1", so that value leaves locking off. A
    /// missing Options structure throws and is logged.
    /// </summary>
    private void SetAutoLock() {
      DCore.Log?.WriteInfo("");
      try {
        Presenter.Statusbar?.SetPath("Set AutoLock");
        string autolock = this.Model.Config.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Options).FieldCollection.getItemByName2(@"AutoLock");
        bool autoLockBool = false;
        Boolean.TryParse(autolock, out autoLockBool);
        if (autoLockBool && DCore.PLMConnector.Count == 1) {
          DCore.PLMConnector.First().LockObject(Model.ModelModifiedDocuments);
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    /// <summary>
    /// This step has no try block, so its exceptions reach whoever runs the step.
    /// </summary>
    private void SetRowHightlightStyles() {
      foreach (KeyValuePair<IXPlmDocument, RowData> pair in Model.FlatContent) {
        pair.Value.SetRowHightlightStyles();
      }
    }
    /// <summary>
    /// Last step. It clears the busy state, turns on selection notifications, raises
    /// DataLoadedNotify in async mode, and brings the window in DCore.InvocatorWNDHandle to the
    /// front.
    /// </summary>
    private void FinishDataLoaded() {
      DCore.Log?.WriteInfo("");

      Presenter.Statusbar?.SetPath("");
      Model.SetStatusBarCount();
      // With the first column fixed, the drag fix in ColumnReordering never has to move it.
      this.m_TreeListViewControl.Columns[0].IsReorderable = false;

      Presenter.SetBuisy(false);
      IsTreeListViewInitilized = true;
      if (DCore.AsyncModeDialog) {
        DataLoadedNotify?.Invoke(this, new EventArgs());
      }
      Presenter.Statusbar?.End();

      // Activate invocator wnd
      if (DCore.InvocatorWNDHandle != IntPtr.Zero) {
        BringWindowToTop(DCore.InvocatorWNDHandle);
      }

      // Reads each row's column text, filter image and the indexer with false for every column, so
      // whatever those getters do runs during this step.
      foreach (var pair in Model.FlatContent) {
        for (int i = 0; i < Model.ColumnDataList.Count; i++) {
          var text = pair.Value[i];
          var filterImage = pair.Value.ColumnFilterImages[i];
          var lowResolutionImage = pair.Value[i, false];
        }
      }
    }
    /// <summary>
    /// TLVLoadSteps from the config comes first. Otherwise the workspace steps are used when this
    /// control sits inside a WorkspaceUC, found by walking its parents when InitTreeListView runs,
    /// and the save-preview steps in every other case.
    /// </summary>
    private void SetLoadSteps() {
      loadSteps = GetLoadStepsFromConfig();
      if (loadSteps.Any()) {
        return;
      }
      if (this.ParentOfType<WorkspaceUC>() != null) {
        loadSteps = GetWorkSpaceLoadSteps();
        return;
      }
      loadSteps = GetSavePreviewLoadSteps();
    }
    private IEnumerable<Action> GetSavePreviewLoadSteps() {
      return new List<Action> {
        InitDataLoaded,
        CreateViewModel,
        CreateTwinCollections,
        ReadMetaData,
        SetRowHightlightStyles,
        TransferModelModified,
        BindViewModel,
        AutoExpandToBeSavedItems,
        SetAutoLock,
        FinishDataLoaded
      };
    }
    /// <summary>
    /// Compared with save preview, this leaves out twin collections, auto-expand and auto-lock, and
    /// runs all check instructions instead of transferring the model-modified state.
    /// </summary>
    private IEnumerable<Action> GetWorkSpaceLoadSteps() {
      return new List<Action> {
        InitDataLoaded,
        CreateViewModel, 
        ReadMetaData,
        SetRowHightlightStyles,
        ExecuteAllCheckInstructions,
        BindViewModel,
        FinishDataLoaded
      };
    }
    /// <summary>
    /// Turns a comma-separated TLVLoadSteps value such as
    /// "InitDataLoaded,CreateViewModel,BindViewModel,FinishDataLoaded" into delegates found by
    /// reflection among public and non-public instance methods. Names are not trimmed and are
    /// case-sensitive, so "A, B" looks up " B". An unknown name is logged and thrown, which ends
    /// InitTreeListView's setup.
    /// </summary>
    private IEnumerable<Action> GetLoadStepsFromConfig() {
      string loadStepsSetting = Model.Config?.getStructure(DCore.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2(@"TLVLoadSteps");
      if (string.IsNullOrWhiteSpace(loadStepsSetting)) {
        return Enumerable.Empty<Action>();
      }
      string[] methodNames = loadStepsSetting.Split(new[] { @"," }, StringSplitOptions.RemoveEmptyEntries);
      var methods = new List<Action>();
      BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public;
      foreach (var methodName in methodNames) {
        var methodInfo = GetType().GetMethod(methodName, flags);
        if (methodInfo == null) {
          var message = "The method with name " + methodName + " which is set in the Field TLVLoadSteps in the Structure Options is not a member of FenraTraUITreeListView.";
          DCore.Log.WriteError(message);
          throw new Exception(message);
        }
        // The method must take no parameters and return void. Otherwise CreateDelegate throws, and
        // so does GetMethod for a name with several overloads.
        Action method = (Action) Action.CreateDelegate(typeof(Action), this, methodInfo);
        methods.Add(method);
      }
      return methods;
    }

    //Adds dataContext to StructureModel - Recursive up/down one row in the hierarchie 
    List<string> GetStructurePath(RowData row, List<string> StructureModel) {
      // Builds the path recursively through ParentRowData, putting each file name without
      // extension in front, and returns the same list it was given. For example, bolt.prt under
      // asm.asm under top.asm gives [top, asm, bolt]. A null argument gives a new empty list.
      if (row == null || StructureModel == null) {
        return new List<string>();
      }
      StructureModel.Insert(0, System.IO.Path.GetFileNameWithoutExtension(row.ModelName)); //add upper caption to the List
      if(row.ParentRowData != null) {
        GetStructurePath(row.ParentRowData, StructureModel);
      }
      return StructureModel; // Return Full Structure-Model with DataContext of a Column
    }
    #endregion
    #region ActiveX
    /// <summary>
    /// Raises each of the two selection events only when it has subscribers. The first carries one
    /// field collection per selected row, with name and value both set to each model name below the
    /// root. It is marked FromOutside when MenuCallInput is given. The second carries each selected
    /// row's current document as a child.
    /// </summary>
    public void ExternalApplicationSelectionChangedNotify(IXPlmDocument MenuCallInput = null) {
      ObservableCollection<object> selectedItems = this.m_TreeListViewControl.SelectedItems;
      if (ActiveXSelectionChanged != null) {
        List<List<string>> structurePackageList = new List<List<string>>();
        foreach (RowData selItem in selectedItems) {
          List<string> StructureModel = new List<string>();
          StructureModel = GetStructurePath(selItem, StructureModel);
          // Drops the top root name, so [top, asm, bolt] is sent as [asm, bolt]. The list is never
          // empty for a selected row, because GetStructurePath always adds the row itself.
          StructureModel.RemoveAt(0);
          structurePackageList.Add(StructureModel);
        }
        CFieldCollectionTableClass cFieldCollectionTableClass = new CFieldCollectionTableClass {
          Attributes = new CFieldCollectionClass()
        };
        IFieldCollectionTable structurePackageListContainer = cFieldCollectionTableClass;
        if (MenuCallInput != null) {
          structurePackageListContainer.Attributes.AddField(@"FromOutside", @"True");
        }
        foreach (List<string> subList in structurePackageList) {
          IFieldCollection structureModel = new CFieldCollectionClass();
          foreach (string listItem in subList) {
            structureModel.AddField(listItem, listItem);
          }
          structurePackageListContainer.Add(structureModel);
        }
        ActiveXSelectionChanged(this, structurePackageListContainer);
      }
      if (ActiveXSelectionChanged2 != null) {
        IXPlmDocument selectedDocuments = new CXPlmDocumentClass {
          Children = new CXPlmDocumentCollectionClass(),
          ParameterList = new CParameterListClass()
        };
        foreach (RowData selItem in selectedItems) {
          selectedDocuments.Children.Add(selItem.CurrentDocument);
        }
        ActiveXSelectionChanged2(this, selectedDocuments);
      }
    }
    #endregion
    #region Settings
    #region LoadOptionMenu
    /// <summary>
    /// Rebuilds the settings submenu "ProfilesItem" if it exists. It adds one checkable entry per
    /// column definition (Caption as header, RowID as tag), the tree-mode toggle, and the profile
    /// reset item when profile mode is on.
    /// </summary>
    internal void LoadSettingsMenu() {
      DCore.Log?.WriteDebug("");
      try {
        RadMenuItem profilesItem = MENU_Settings.Items.OfType<RadMenuItem>().FirstOrDefault(x => x.Name == @"ProfilesItem");
        if (profilesItem == null) {
          return;
        }
        profilesItem.Items.Clear();

        // A new resource dictionary is loaded from the pack URI each time the menu is rebuilt.
        Style style = (Style) new System.Windows.ResourceDictionary() { Source = new Uri(@"pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadContextMenu.xaml") }[@"FenraTraContextMenuItemStyle"];
        bool isFirstColumn = true;
        foreach (IFieldCollection columnDefinition in ColumnsDefinition.FieldCollectionTable) {
          RadMenuItem columnMenuItem = new RadMenuItem();
          columnMenuItem.Style = style;
          columnMenuItem.StaysOpenOnClick = true;
          columnMenuItem.Header = columnDefinition.getItemByName2(@"Caption");
          columnMenuItem.Tag = columnDefinition.getItemByName2(@"RowID");
          columnMenuItem.IsCheckable = true;
          bool visibility;
          // The check mark comes from the column definition's Visible attribute, true when
          // missing, not from the column's current visibility. A value that cannot be parsed
          // leaves the entry unchecked.
          if (bool.TryParse(columnDefinition.Attributes?.getItemByName2(@"Visible") ?? bool.TrueString, out visibility)) {
            columnMenuItem.IsChecked = visibility;
          }

          // The first column is always shown checked and cannot be switched off from here.
          if (isFirstColumn) {
            columnMenuItem.IsCheckable = false;
            columnMenuItem.IsChecked = true;
            columnMenuItem.IsEnabled = false;
            isFirstColumn = false;
          }
          profilesItem.Items.Add(columnMenuItem);
        }
        ///===Seperator===  
        Binding bindingHasStructure = new Binding("HasStructure") {
          Source = Model,
          Converter = new BoolToCollapsedConvert()
        };

        RadMenuItem menuItemSeperator1 = new RadMenuItem();
        menuItemSeperator1.IsSeparator = true;
        menuItemSeperator1.Style = style;
        menuItemSeperator1.SetBinding(UIElement.VisibilityProperty, bindingHasStructure);
        profilesItem.Items.Add(menuItemSeperator1);

        RadMenuItem treeListMode = new RadMenuItem {
          Name = @"TREELISTMODE",
          Header = DCore.FenraTraUtils.GetMessage("NDL0126"),
          IsCheckable = true,
          IsChecked = Model.IsTreeListMode,
          Style = style
        };
        treeListMode.SetBinding(UIElement.VisibilityProperty, bindingHasStructure);
        profilesItem.Items.Add(treeListMode);

        //===Seperator===
        if (DCore.UserProfileMode) {
          profilesItem.Items.Add(new RadMenuItem() { IsSeparator = true, Style = style });
          RadMenuItem resetProfiles = new RadMenuItem();
          resetProfiles.StaysOpenOnClick = true;
          resetProfiles.Header = DCore.FenraTraUtils.GetMessage("NDL0054");
          resetProfiles.Name = @"RESETPROFILES";
          // If the image file was missing, the resource lookup gives null and the item has no
          // icon.
          resetProfiles.Icon = new Image() { Source = Resources[@"URI_Undo_transparent_16x16.png"] as ImageSource, Stretch = System.Windows.Media.Stretch.None };
          resetProfiles.Style = style;
          profilesItem.Items.Add(resetProfiles);
        }
      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    #endregion
    #region Settings Button Clicked
    /// <summary>
    /// Handles clicks in the settings menu. Checkable entries act only when their parent's Header
    /// is not a non-blank string. The tree-mode entry changes the view mode; other checkable
    /// entries show or hide the column whose Header equals the entry's header. Both return without
    /// rebuilding the menu, so the check marks stay as clicked.
    /// </summary>
    internal void MENU_Settings_Click(object sender, Telerik.Windows.RadRoutedEventArgs e) {
      try {
        RadMenuItem menuItem = e.OriginalSource as RadMenuItem;
        if (menuItem == null) {
          return;
        }
        RadMenuItem parentMenu = menuItem.Parent as RadMenuItem;
        if (menuItem.IsCheckable) {
          string header = (parentMenu).Header as string;
          if (menuItem.Name == @"TREELISTMODE") {
            if (string.IsNullOrWhiteSpace(header)) {
              bool value = menuItem.IsChecked;
              Model.IsTreeListMode = value;
              this.SetViewModel(value);
            }
            return;
          } else {
            if (string.IsNullOrWhiteSpace(header)) {
              foreach (var column in m_TreeListViewControl.Columns) {
                if ((column.Header as string) == menuItem.Header as string) {
                  column.IsVisible = menuItem.IsChecked;
                  break;
                }
              }
            }
            return;
          }

        }
        if (menuItem.Name == @"RESETPROFILES") {
          // If the message box result marks the dialog as cancelled, the default profile is not
          // loaded.
          if (FenraTraMessageBox.Show(DCore.FenraTraUtils.GetMessage("NDL0135"), "Attention", true, null, FenraTraMessageBox.PictureArt.Warning, 0)[@"IsCancle"]) {
            return;
          }
          UserProfile_LoadDefault();
        }

        // Reached for non-checkable items, and rebuilds the menu from the column definitions.
        LoadSettingsMenu();
      } catch (Exception ex) {
        DCore.Log?.WriteError(ex.ToString());
      }
    }
    internal void BTNLeftMenuHide_Click(object sender, RoutedEventArgs e) {
      this.SIDEBAR.Visibility = System.Windows.Visibility.Collapsed;
    }
    internal void BTNLeftMenuShow_Click(object sender, RoutedEventArgs e) {
      this.SIDEBAR.Visibility = System.Windows.Visibility.Visible;
    }
    /// <summary>
    /// Asks for a target file named after the model, with the xDAT type. It writes modified values
    /// back into each top-level content document, then serializes the whole content document.
    /// Cancelling the dialog gives an empty name and ends early. The finally block hides the splash
    /// screen on every exit.
    /// </summary>
    internal void SerializeDataModel(object sender, RoutedEventArgs e) {
      try {
        EvtaVia.INetDocument netDocumentSerializer = new EvtaVia.NetDocument();
        string modelName = Model.ContentDataSourceFENRATRA.Children[1].ParameterList.getFieldFromFieldCollection(DCore.CDTNames.FieldName_ModelName).StringValue;
        string fileName = DCore.AttachFileDialog("FenraTraDataModel_" + modelName, "FenraTraDataModel", "xDAT" );
        if (string.IsNullOrWhiteSpace(fileName)) {
          return;
        }

        DCore.SplashScreen?.Show(true, false, false);
        
        foreach (var TData in ContentFenraTraDocuments.Children) {
          this.NovateModifiedBack(TData);
        }
        netDocumentSerializer.Set(Model.ContentDataSourceFENRATRA);
        netDocumentSerializer.Serialize(fileName);
        DCore.WMessage("DataExport was serialized to " + fileName, FenraTraMessageType.INFO);
        return;
      } catch (Exception ex) {
        DCore.Log?.WriteError(ex.ToString());
      } finally {
        DCore.SplashScreen?.Show(false, false, false);
      }
    }
    internal void ShowSelectedDataModel(object sender, RoutedEventArgs e) {
      try {
        // The selected documents are turned into an XML string with toXMLString(-1) and shown in
        // the visualizer.
        FenraTraDTVisualizer.Show(this.GetSelectedDocuments().toXMLString(-1), true, null, 0);
      } catch (Exception ex) {
        DCore.Log?.WriteError(ex.ToString());
      }
    }
    #endregion
    #region UserProfile
    private void UserProfile_Save(object sender, RoutedEventArgs e) {
      if (DCore.UserProfileMode) {
        BelteDor.UserProfile.UserProfile.TLV_Save_UserProfile(this, DCore.UserProfileFileName);
      }
    }
    /// <summary>
    /// Puts the columns back in the configured order with their visibility and width; filter image
    /// columns keep their width. It then sets the frozen column count (1 when the option is missing
    /// or unparseable). Unless setViewModel is false, it also applies the configured view mode,
    /// tree mode when that option is missing.
    /// </summary>
    private void UserProfile_LoadDefault(bool setViewModel = true) {
      DCore.Log?.WriteDebug("");
      try {
        IEnumerable<GridViewColumn> currentColumns = m_TreeListViewControl.Columns.OfType<GridViewColumn>();
        List<GridViewColumn> orderedColumns = new List<GridViewColumn>();
        foreach (IFieldCollection columnDefinition in ColumnsDefinition.FieldCollectionTable) {
          // First throws when a definition has no column with that RowID. The error is logged, and
          // the column order stays as it was, because the columns are cleared only after the loop.
          GridViewColumn column = currentColumns.First(x => x.Tag.ToString() == columnDefinition.getItemByName2(@"RowID"));
          bool visibility ;
          if (bool.TryParse(columnDefinition.Attributes?.getItemByName2(@"Visible")?? bool.TrueString, out visibility)) {
            column.IsVisible = visibility;
          }
          double width;
          if ((column).GetType().ToString() != @"com.fenratra.BelteDor.TreeFilter.FilterImageColumn" &&
              double.TryParse(columnDefinition.getItemByName2(@"Width"), out width)) {
            column.Width = width;
          }
          orderedColumns.Add(column);
        }
        // Columns that no definition names are not added back, so they leave the grid.
        m_TreeListViewControl.Columns.Clear();
        m_TreeListViewControl.Columns.AddRange(orderedColumns);

        int frozenCols = 0;
        this.m_TreeListViewControl.FrozenColumnCount = int.TryParse(Presenter.OptionsCollection.getItemByName2(@"FrozenColumnCount"), out frozenCols) ? frozenCols : 1;

        if (setViewModel) {
          bool isTreeListMode;
          if (bool.TryParse(Presenter.OptionsCollection.getItemByName2(@"TreeListMode"), out isTreeListMode)) {
            SetViewModel(isTreeListMode);
          } else {
            SetViewModel(true);
          }
        }

      } catch (Exception e) {
        DCore.Log?.WriteError(e.ToString());
      }
    }
    #endregion 
    #endregion

    public delegate void HyperLinkClick(object sender, RoutedEventArgs e);
    public delegate void FenraTraDocumentCheckBoxClick(object sender, RoutedEventArgs e);
  }
}
