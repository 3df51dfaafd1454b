/*
 * Builds a workspace browser from configured workspace definitions. It shows a Telerik tree of
 * workspaces, a tree of the selected workspace's directories, and a file list for the selected
 * directory. InitializeWorkspace must run first: it fills Workspaces, may append a local work
 * directory workspace, creates both trees and their context menus, selects a workspace and calls
 * ReloadWorkspace. Choosing a workspace rebuilds its directory items and file list through
 * ReloadWorkspace, while choosing a directory rebuilds only that directory's files through
 * ReloadDirectory; both replace FilesInWorkspaceCTRL with a new tree list view. Context menu
 * clicks package the clicked item into an input document for MenuCallbacks, whose actions can call
 * back into the public reload, rename and add methods.
 */
using com.fenratra.BelteDor.ContextMenue;
using com.fenratra.BelteDor.TreeListView;
using com.fenratra.BelteDor.UserControls;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.TreeView;
using XPlmComConnector;
using XPlmComDataTypes;


namespace com.fenratra.BelteDor.Workspace
{
    /// <summary>
    /// Interaction logic for WorkspaceUC.xaml.
    /// </summary>
    public partial class WorkspaceUC : UserControl, IContextMenuSupport, INotifyPropertyChanged
    {
        /// <summary>
        /// Replaced, not reused, by ReloadWorkspace and ReloadDirectory each time a file list is
        /// shown, so code holding an older instance holds a control no longer placed in
        /// GRID_FilesView.
        /// </summary>
        internal FenraTraUITreeListView FilesInWorkspaceCTRL { get; set; }
        /// <summary>
        /// Created in InitializeWorkspace and null until then, which SetStatusBarMessage uses as
        /// its sign that initialization has not happened; its ItemsSource is swapped on each full
        /// reload of the selected workspace.
        /// </summary>
        internal RadTreeView DirectoriesInWorkspaceCTRL { get; set; }
        internal RadTreeView WorkspaceCTRL { get; set; }
        /// <summary>
        /// Static and assigned by every constructor, so all instances share the core passed to the
        /// most recently created control; Config below behaves the same way.
        /// </summary>
        internal static Core DCore { get; private set; } = null;
        /// <summary>
        /// Rebuilt each time a context menu opens; the click and keyboard handlers read it, so they
        /// rely on an Opening having happened first.
        /// </summary>
        internal MenuCall MenuCallbacks { get; set; } = null;
        /// <summary>
        /// Configured workspaces in definition order, with the local work directory workspace
        /// appended at the end when included. Names serve as lookup keys: both reload methods
        /// require exactly one workspace with a given name.
        /// </summary>
        internal ObservableCollection<WorkspaceItem> Workspaces { get; set; } = null;
        public RadContextMenu WorkspaceCM { get; set; } = null;
        public RadContextMenu WorkspaceDirectoryCM { get; set; } = null;
        /// <summary>
        /// When true, each newly built file list is connected to the "WorkSpace" property grid of
        /// the enclosing MainDialogPresenter.
        /// </summary>
        public bool IsPropertyGridSupport { get; set; } = false;
        /// <summary>
        /// Resolved in InitializeWorkspace, and used again by ReloadWorkspace to rebuild the local
        /// work directory workspace, which has no named definition of its own.
        /// </summary>
        public string FenraTraLocalWorkDir { get; set; }
        public static IParameterList Config { get; set; } = null;
        /// <summary>
        /// Passed to MenuCall and to the generic input documents to identify this control as the
        /// origin of menu calls.
        /// </summary>
        private string InvokerTag { get; set; } = "WORKSPACE";

        /// <summary>
        /// Stores the shared core and config before InitializeComponent. The trees are not built
        /// here, so InitializeWorkspace has to be called separately; until then the Loaded
        /// handler's status bar refresh returns early.
        /// </summary>
        public WorkspaceUC(Core core, IParameterList config)
        {
            DCore = core;
            Config = config;
            InitializeComponent();

            this.Loaded += OnSetStatusBarMessage;
        }

        /// <summary>
        /// Builds the whole view. Any exception is logged and swallowed, which can leave the view
        /// partly built, for example with trees created but no context menus attached.
        /// </summary>
        public void InitializeWorkspace()
        {
            try
            {
                // A fresh collection each call; WorkspaceCTRL is bound to this instance when it is
                // created further down.
                Workspaces = new ObservableCollection<WorkspaceItem>();
                ITable tbl_WorkspacesDefinition = WSConfigModel.GetWorkspacesDefinition(true);
                // Without a definitions table nothing is built, and both tree controls stay null.
                if (tbl_WorkspacesDefinition == null)
                {
                    DCore.Log?.WriteError("WorkspaceDefinition == null");
                    return;
                }

                foreach (IFieldCollection fc_Workspace in tbl_WorkspacesDefinition.FieldCollectionTable)
                {
                    Workspaces.Add(new WorkspaceItem(fc_Workspace, this, false));
                }
                // A missing or unparsable attribute leaves workDirInclude false, so the local work
                // directory workspace is only added when the attribute reads true.
                _ = bool.TryParse(tbl_WorkspacesDefinition.Attributes?.getItemByName2("FenraTraWorkDirInclude"), out bool workDirInclude);
                if (workDirInclude)
                {
                    IXPlmUtilities utils = new CXPlmUtilitiesClass();
                    utils.ReadXmlConfigurationFiles();
                    // A LocalWorkDir field in Config takes precedence; the utilities'
                    // configuration property is read only when that field is absent.
                    IField workDir = Config.FieldCollection.getItemByName("LocalWorkDir");
                    if (workDir == null)
                    {
                        FenraTraLocalWorkDir = utils.GetProperty("LocalWorkDir");
                    }
                    else
                    {
                        FenraTraLocalWorkDir = workDir.StringValue;
                    }

                    if (System.IO.Directory.Exists(FenraTraLocalWorkDir))
                    {
                        // Skips adding when a configured workspace already has exactly this
                        // directory string; the comparison is ordinal, so different casing or a
                        // trailing separator counts as a different directory.
                        if (Workspaces.Where(x => x.Directory == FenraTraLocalWorkDir).ToList().Count == 0)
                        {
                            System.IO.DirectoryInfo di = new(FenraTraLocalWorkDir);
                            // Parent is null only for a root directory such as a drive root, which
                            // is refused with a warning instead of being added as a workspace.
                            if (di.Parent == null)
                            {
                                string msg = string.Format(utils.GetMessage("NDL0169"), FenraTraLocalWorkDir);
                                FenraTraMessageBox.Show(msg, "Attention", false, null, FenraTraMessageBox.PictureArt.Warning);
                                DCore.Log?.WriteWarning(msg);
                            }
                            else
                            {
                                // The depth limit is 10 unless a parseable MaxDepth attribute
                                // overrides it: MaxDepth "3" gives 3, while a missing or
                                // non-numeric value keeps 10.
                                int maxDepth = 10; // Default
                                if (int.TryParse(tbl_WorkspacesDefinition.Attributes?.getItemByName2("MaxDepth"), out int maxDepthXPlmwork))
                                {
                                    maxDepth = maxDepthXPlmwork;
                                }
                                // Appended last, so it appears after all configured workspaces in
                                // the tree.
                                Workspaces.Add(new WorkspaceItem(WSConfigModel.GetXPlmLocalWorkDirWorkspaceDefintion(FenraTraLocalWorkDir, maxDepth), this, false));
                            }
                        }
                    }
                    else
                    {
                        string msg = string.Format(utils.GetMessage("NDL0170"), FenraTraLocalWorkDir);
                        FenraTraMessageBox.Show(msg, "Attention", false, null, FenraTraMessageBox.PictureArt.Warning);
                        DCore.Log?.WriteWarning(msg);
                    }
                }
                // Runs after the list is complete so that the CAX types of the local work
                // directory workspace are included.
                CollectCommonCADAdapters();

                // The workspace tree is created in code, bound to Workspaces, and given the item
                // template from this control's resources.
                WorkspaceCTRL = new RadTreeView()
                {
                    Margin = new Thickness(0, 5, 0, 0),
                    ItemsSource = Workspaces,
                    ItemTemplate = this.Resources["WorkspaceItemTemplate"] as DataTemplate
                };
                DockPanel.SetDock(WorkspaceCTRL, Dock.Top);
                DCKP_Workspace.Children.Add(WorkspaceCTRL);

                // No ItemsSource yet; ReloadWorkspace assigns the DirectoryItems of the selected
                // workspace.
                DirectoriesInWorkspaceCTRL = new RadTreeView()
                {
                    Margin = new Thickness(0, 5, 0, 0),
                    ItemTemplate = this.Resources["DirectoryItemTemplate"] as DataTemplate
                };
                DockPanel.SetDock(DirectoriesInWorkspaceCTRL, Dock.Top);
                DCKP_Directory.Children.Add(DirectoriesInWorkspaceCTRL);

                // Only when both attributes are true does the local work directory become the
                // active workspace, overriding every IsActive flag from the definitions.
                _ = bool.TryParse(tbl_WorkspacesDefinition.Attributes?.getItemByName2("FenraTraWorkDirIsActive"), out bool workDirIsActive);
                if (workDirInclude && workDirIsActive)
                {
                    // For example, with three workspaces where the last one points at
                    // FenraTraLocalWorkDir, the flags become false, false, true.
                    foreach (WorkspaceItem workspace in Workspaces)
                    {
                        if (workspace.Directory == FenraTraLocalWorkDir)
                        {
                            workspace.IsActive = true;
                        }
                        else
                        {
                            workspace.IsActive = false;
                        }
                    }
                }

                // The first active workspace wins; later workspaces with IsActive true are not
                // selected.
                int i = 0;
                for (i = 0; i < Workspaces.Count(); i++)
                {
                    if (Workspaces[i].IsActive)
                    {
                        // SelectedItem is set before the reload because ReloadWorkspace only
                        // rebuilds the directory tree and file list for the workspace that is
                        // currently selected.
                        WorkspaceCTRL.SelectedItem = Workspaces[i];
                        ReloadWorkspace(Workspaces[i].Name, WSConfigModel.GetDirectoryName(Workspaces[i].StartupLocation));
                        break;
                    }
                }
                // Falls back to the first workspace when none is marked active.
                if (WorkspaceCTRL.SelectedItem == null)
                {
                    WorkspaceCTRL.SelectedItem = Workspaces[0];
                    ReloadWorkspace(Workspaces[0].Name, WSConfigModel.GetDirectoryName(Workspaces[0].StartupLocation));
                }

                // Handlers are attached after the initial selection and reload, so those selection
                // changes do not run the handlers and trigger a second reload.
                WorkspaceCTRL.SelectionChanged += WorkspaceCTRL_SelectionChanged;
                DirectoriesInWorkspaceCTRL.SelectionChanged += DirectoriesInWorkspaceCTRL_SelectionChanged;

                // Measuring with unbounded space yields each tree's natural width. The column gets
                // the wider of the two plus 50, capped at 450: widths 220 and 310 give 360, while
                // 200 and 480 give 530, which is cut to 450.
                WorkspaceCTRL.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                DirectoriesInWorkspaceCTRL.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                if (WorkspaceCTRL.DesiredSize.Width < DirectoriesInWorkspaceCTRL.DesiredSize.Width)
                {
                    ControlViewColumn.Width = new GridLength(DirectoriesInWorkspaceCTRL.DesiredSize.Width + 50);
                }
                else
                {
                    ControlViewColumn.Width = new GridLength(WorkspaceCTRL.DesiredSize.Width + 50);
                }
                if (ControlViewColumn.Width.Value > 450)
                {
                    ControlViewColumn.Width = new GridLength(450);
                }
                // The workspace row is sized to the workspace tree's desired height plus 100.
                WorkspaceRow.Height = new GridLength(WorkspaceCTRL.DesiredSize.Height + 100);

                #region ContextMenus
                // Both menus share the item container style taken from this resource dictionary.
                ResourceDictionary dict = new()
                {
                    Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadContextMenu.xaml")
                };
                // No items are set here; RadTreeView_Opening fills them from Config each time the
                // menu opens.
                WorkspaceCM = new RadContextMenu()
                {
                    ItemContainerStyle = dict["FenraTraContextMenuItemStyle"] as Style
                };
                // Both menus share one click handler and one opening handler, which branch on the
                // type of the clicked node's data.
                WorkspaceCM.ItemClick += RadTreeView_ItemClick;
                WorkspaceCM.Opening += RadTreeView_Opening;
                RadContextMenu.SetContextMenu(WorkspaceCTRL, WorkspaceCM);

                WorkspaceDirectoryCM = new RadContextMenu()
                {
                    ItemContainerStyle = dict["FenraTraContextMenuItemStyle"] as Style
                };
                WorkspaceDirectoryCM.ItemClick += RadTreeView_ItemClick;
                WorkspaceDirectoryCM.Opening += RadTreeView_Opening;
                RadContextMenu.SetContextMenu(DirectoriesInWorkspaceCTRL, WorkspaceDirectoryCM);
                #endregion
            }
            catch (Exception e)
            {
                DCore.Log?.WriteError(e.ToString());
            }
        }
        /// <summary>
        /// Rebuilds one workspace's directory items from its definition. If that workspace is the
        /// selected one, it also rebinds the directory tree, creates a new file list, and selects
        /// selectedDirectory, where empty means the first directory item. The splash screen is
        /// closed on the early exits but not after a full reload; the selection handlers close it
        /// themselves.
        /// </summary>
        public void ReloadWorkspace(string workspaceName, string selectedDirectory = "")
        {
            IXPlmUtilities utils = new CXPlmUtilitiesClass();
            bool initFileList = false;

            // Zero or duplicate name matches log an error and abort.
            List<WorkspaceItem> matches = Workspaces.Where(x => x.Name == workspaceName).ToList();
            if (matches.Count() != 1)
            {
                DCore.Log?.WriteError("Workspaces.Where(x => x.Name == workspaceName).ToList()");
                DCore.SplashScreen?.Show(false);
                return;
            }

            WorkspaceItem workspace = matches.First();
            // A reference comparison: only the selected workspace drives the visible trees, while
            // any other workspace just receives fresh directory data.
            if ((object)workspace == WorkspaceCTRL.SelectedItem)
            {
                initFileList = true;
            }

            WorkspaceItem newWorkspace = null;
            // The local work directory workspace is rebuilt from FenraTraLocalWorkDir and its own
            // recursion depth, since it cannot be looked up by name.
            if (workspace.IsFenraTraLocalWorkDirectory)
            {
                newWorkspace = new WorkspaceItem(WSConfigModel.GetXPlmLocalWorkDirWorkspaceDefintion(FenraTraLocalWorkDir, workspace.MaxDirectoryRecursionDepth), this, true);
            }
            else
            {
                newWorkspace = new WorkspaceItem(WSConfigModel.GetWorkspaceDefinition(workspaceName), this, true);
            }
            // Only the directory collections are copied, so the existing WorkspaceItem stays in
            // Workspaces and remains the tree's bound and selected item.
            workspace.DirectoryItems = newWorkspace.DirectoryItems;
            workspace.DirectoryItemsFlat = newWorkspace.DirectoryItemsFlat;
            if (!initFileList)
            {
                DCore.SplashScreen?.Show(false);
                return;
            }

            DirectoriesInWorkspaceCTRL.ItemsSource = workspace.DirectoryItems;
            // With no startup location, the first directory item is expanded so that its children
            // are visible.
            if (string.IsNullOrWhiteSpace(workspace.StartupLocation))
            {
                workspace.DirectoryItems.First().IsExpanded = true;
            }

            // A new file list is created on each reload; its DataLoadedNotify refreshes the status
            // bar once the data has been loaded.
            FilesInWorkspaceCTRL = new FenraTraUITreeListView(false)
            {
                Name = "WorkSpace"
            };
            FilesInWorkspaceCTRL.DataLoadedNotify += OnSetStatusBarMessage;

            // Clearing first keeps a single file list in GRID_FilesView.
            GRID_FilesView.Children.Clear();
            GRID_FilesView.Children.Add(FilesInWorkspaceCTRL);

            if (string.IsNullOrWhiteSpace(selectedDirectory))
            {
                DirectoriesInWorkspaceCTRL.SelectedItem = workspace.DirectoryItems.First();
                FilesInWorkspaceCTRL.InitTreeListView(DCore, Config, workspace.DirectoryItems.First().FilesViewInput);
            }
            else
            {
                // Searches the flattened list so a nested directory can be selected. Exactly one
                // match is required; otherwise an info message is shown and the first directory
                // item is used.
                List<DirectoryItem> matchingDirectories = workspace.DirectoryItemsFlat.Where(x => x.Directory == selectedDirectory).ToList();
                if (matchingDirectories.Count == 1)
                {
                    DirectoriesInWorkspaceCTRL.SelectedItem = matchingDirectories.First();
                    FilesInWorkspaceCTRL.InitTreeListView(DCore, Config, matchingDirectories.First().FilesViewInput);
                }
                else
                {
                    FenraTraMessageBox.Show(DCore.FenraTraUtils.GetMessage("NDL0216"), "Attention", false, null, FenraTraMessageBox.PictureArt.Info);
                    DirectoriesInWorkspaceCTRL.SelectedItem = workspace.DirectoryItems.First();
                    FilesInWorkspaceCTRL.InitTreeListView(DCore, Config, workspace.DirectoryItems.First().FilesViewInput);
                }
            }

            if (IsPropertyGridSupport)
            {
                // The presenter is found through the parent chain; if either the presenter or its
                // grid is missing, nothing is connected.
                MainDialogPresenter dlgPresenter = this.ParentOfType<MainDialogPresenter>();
                dlgPresenter?.GetPropertyGrid("WorkSpace")?.ConnectToFenraTraTreeListViewControl(FilesInWorkspaceCTRL);
            }
        }
        /// <summary>
        /// Refreshes one directory's files in place and replaces the file list, leaving the
        /// directory tree and its selection untouched. The workspace name and the directory path
        /// must each match exactly one item; otherwise it logs, closes the splash screen and
        /// returns.
        /// </summary>
        public void ReloadDirectory(string workspaceName, string selectedDirectory = "")
        {
            List<WorkspaceItem> matches = Workspaces.Where(x => x.Name == workspaceName).ToList();
            if (matches.Count() != 1)
            {
                DCore.Log?.WriteError("Workspaces.Where(x => x.Name == workspaceName).ToList()");
                DCore.SplashScreen?.Show(false);
                return;
            }

            List<DirectoryItem> matchingDirectories = matches.First().DirectoryItemsFlat.Where(x => x.Directory == selectedDirectory).ToList();
            if (matchingDirectories.Count() != 1)
            {
                DCore.Log?.WriteError("DirectoryItemsFlat.Where(x => x.Directory == selectedDirectory).ToList()");
                DCore.SplashScreen?.Show(false);
                return;
            }

            DirectoryItem directoryItem = matchingDirectories.First();
            // A throwaway DirectoryItem with the same path, workspace and recursion level loads
            // the files. Only its file collections are copied, so the tree keeps its existing
            // node.
            DirectoryItem newDirectoryItem = new(selectedDirectory, matches.First(), directoryItem.RecursionLevel, true);
            directoryItem.FilesInDirectory = newDirectoryItem.FilesInDirectory;
            directoryItem.FilesViewInput = newDirectoryItem.FilesViewInput;

            FilesInWorkspaceCTRL = new FenraTraUITreeListView(false)
            {
                Name = "WorkSpace"
            };
            FilesInWorkspaceCTRL.DataLoadedNotify += OnSetStatusBarMessage;

            GRID_FilesView.Children.Clear();
            GRID_FilesView.Children.Add(FilesInWorkspaceCTRL);

            FilesInWorkspaceCTRL.InitTreeListView(DCore, Config, directoryItem.FilesViewInput);

            if (IsPropertyGridSupport)
            {
                MainDialogPresenter dlgPresenter = this.ParentOfType<MainDialogPresenter>();
                dlgPresenter?.GetPropertyGrid("WorkSpace")?.ConnectToFenraTraTreeListViewControl(FilesInWorkspaceCTRL);
            }
        }
        /// <summary>
        /// Adapter that lets the status bar refresh serve as both the Loaded handler and the
        /// DataLoadedNotify handler.
        /// </summary>
        public void OnSetStatusBarMessage(object sender, EventArgs e)
        {
            SetStatusBarMessage();
        }
        /// <summary>
        /// Composes the status text from the workspace's recursion depth, the file count of the
        /// selected directory, and every file extension of the workspace's CAX types. Errors are
        /// logged, not thrown.
        /// </summary>
        public void SetStatusBarMessage()
        {
            try
            {
                string msg = "";
                // Still null when Loaded fires before InitializeWorkspace has run.
                if (DirectoriesInWorkspaceCTRL == null)
                {
                    return;
                }

                WorkspaceItem wsItem = (WorkspaceItem)WorkspaceCTRL.SelectedItem;
                if (wsItem != null)
                {
                    msg += DCore.FenraTraUtils.GetMessage("NDL0215") + ": " + wsItem.MaxDirectoryRecursionDepth.ToString();
                }
                DirectoryItem dirItem = (DirectoryItem)DirectoriesInWorkspaceCTRL.SelectedItem;
                // With no selected directory or no file collection, the count converts to an empty
                // string instead of throwing.
                msg += "   " + DCore.FenraTraUtils.GetMessage("NDL0214") + ": " + Convert.ToString(dirItem?.FilesInDirectory?.Count());
                // i counts extensions across all CAX types, so only the first extension gets the
                // label. For example, ".prt", ".asm" and ".drw" become the label followed by "PRT
                // | ASM | DRW".
                int i = 0;
                foreach (CAXType caxType in ((WorkspaceItem)WorkspaceCTRL.SelectedItem).CAXTypes)
                {
                    foreach (string extension in caxType.FileExtensions)
                    {
                        string ext = extension.Replace(".", "");
                        if (i == 0)
                        {
                            msg += "   " + DCore.FenraTraUtils.GetMessage("NDL0167") + ": " + ext.ToUpper();
                        }
                        else
                        {
                            msg += " | " + ext.ToUpper();
                        }
                        ++i;
                    }
                }
                // Written to the status bar of the file list's presenter; if FilesInWorkspaceCTRL
                // does not exist yet, the resulting exception is logged.
                FilesInWorkspaceCTRL.Presenter.Statusbar?.SetCount(msg);
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }


        /// <summary>
        /// Reloads the newly selected workspace at its startup directory. The directory handler is
        /// detached while this runs because ReloadWorkspace sets the directory tree's SelectedItem,
        /// which would otherwise start a second, directory-level reload.
        /// </summary>
        private void WorkspaceCTRL_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            DirectoriesInWorkspaceCTRL.SelectionChanged -= DirectoriesInWorkspaceCTRL_SelectionChanged;
            // The splash screen is shown with different arguments depending on
            // DCore.AsyncModeDialog and is hidden again after the reload.
            if (DCore.AsyncModeDialog)
            {
                DCore.SplashScreen?.Show(true, false);
            }
            else
            {
                DCore.SplashScreen?.Show(true, true, true);
            }

            try
            {
                WorkspaceItem wsItem = (WorkspaceItem)WorkspaceCTRL.SelectedItem;
                ReloadWorkspace(wsItem.Name, WSConfigModel.GetDirectoryName(wsItem.StartupLocation));
                SetStatusBarMessage();
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }

            // Runs after both success and a logged exception, so the splash screen is hidden and
            // the handler reattached in either case.
            DCore.SplashScreen?.Show(false);
            DirectoriesInWorkspaceCTRL.SelectionChanged += DirectoriesInWorkspaceCTRL_SelectionChanged;
        }
        /// <summary>
        /// Reloads the files of the chosen directory, detaching itself meanwhile so that selection
        /// changes made during the reload do not re-enter. When the selection is empty, the first
        /// directory of the selected workspace is reloaded instead.
        /// </summary>
        private void DirectoriesInWorkspaceCTRL_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            DirectoriesInWorkspaceCTRL.SelectionChanged -= DirectoriesInWorkspaceCTRL_SelectionChanged;
            if (DCore.AsyncModeDialog)
            {
                DCore.SplashScreen?.Show(true, false);
            }
            else
            {
                DCore.SplashScreen?.Show(true, true, true);
            }

            try
            {
                DirectoryItem dirItem = (DirectoryItem)DirectoriesInWorkspaceCTRL.SelectedItem;
                if (dirItem != null)
                {
                    ReloadDirectory(dirItem.BelongingWorkspace.Name, dirItem.Directory);
                }
                else
                {
                    DirectoryItem root = ((WorkspaceItem)WorkspaceCTRL.SelectedItem).DirectoryItems.First();
                    ReloadDirectory(root.BelongingWorkspace.Name, root.Directory);
                }
                SetStatusBarMessage();
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }

            DCore.SplashScreen?.Show(false);
            DirectoriesInWorkspaceCTRL.SelectionChanged += DirectoriesInWorkspaceCTRL_SelectionChanged;
        }
        /// <summary>
        /// Reload action for the directory context menu. The clicked item arrives in the second
        /// child document as the field FenraTraWorkspaceSourceItem, as built by
        /// RadTreeView_ItemClick.
        /// </summary>
        public void ReloadDirectoryContextMenu(IXPlmDocument pInput)
        {
            DirectoryItem sourceItem = pInput?.Children[1]?.ParameterList?.FieldCollection?.getItemByName("FenraTraWorkspaceSourceItem")?.Value
                                                                                                                            as DirectoryItem;
            // If the menu was opened on a directory other than the selected one, nothing is
            // reloaded, since the file list shows only the selected directory.
            if ((sourceItem is not null) && ((DirectoriesInWorkspaceCTRL.SelectedItem as DirectoryItem) != sourceItem))
            {
                return;
            }

            // Without a source item, the selected directory is used, then the first directory of
            // the selected workspace.
            if (sourceItem is null)
            {
                sourceItem = DirectoriesInWorkspaceCTRL.SelectedItem as DirectoryItem;
            }

            if (sourceItem is null)
            {
                sourceItem = ((WorkspaceItem)WorkspaceCTRL.SelectedItem).DirectoryItems.First();
            }

            ReloadDirectory(sourceItem.BelongingWorkspace.Name, sourceItem.Directory);
        }
        /// <summary>
        /// Reload action for the workspace context menu. It uses the clicked workspace, falling
        /// back to the selected one, and passes no directory, so a reload of the selected workspace
        /// shows its first directory item.
        /// </summary>
        public void ReloadWorkspaceContextMenu(IXPlmDocument pInput)
        {
            WorkspaceItem sourceItem = pInput?.Children[1]?.ParameterList?.FieldCollection?.getItemByName("FenraTraWorkspaceSourceItem")?.Value
                                                                                                                            as WorkspaceItem;
            if (sourceItem is null)
            {
                sourceItem = WorkspaceCTRL.SelectedItem as WorkspaceItem;
            }
            ReloadWorkspace(sourceItem.Name);
        }


        /// <summary>
        /// Makes sure DCore.CommonCADAdapter holds one COM adapter for each CAD identifier used by
        /// any workspace's CAX types. Matching is case-insensitive, so identifiers differing only
        /// in case share one adapter; unrecognised identifiers are only logged.
        /// </summary>
        private void CollectCommonCADAdapters()
        {
            foreach (WorkspaceItem ws in Workspaces)
            {
                foreach (CAXType caxType in ws.CAXTypes)
                {
                    List<IXPlmCommonCADAdapter> existingCad = DCore.CommonCADAdapter.Where(x => x.CadIdentifier.ToLower() == caxType.CadIdentifier.ToLower()).ToList();
                    if (existingCad.Count == 0)
                    {
                        // Creation failures are logged per CAX type, so one failure does not stop
                        // the remaining adapters; for example, an unregistered ProgID makes
                        // GetTypeFromProgID return null and CreateInstance throw.
                        try
                        {
                            switch (caxType.CadIdentifier.ToLower())
                            {
                                case "solidworks":
                                    DCore.CommonCADAdapter.Add((IXPlmCommonCADAdapter)Activator.CreateInstance(Type.GetTypeFromProgID("FenraTraComSolidWorksConnector.CSolidWorks")));
                                    break;
                                case "solidedge":
                                    DCore.CommonCADAdapter.Add((IXPlmCommonCADAdapter)Activator.CreateInstance(Type.GetTypeFromProgID("FenraTraSolidEdgeConnector.CSolidEdge")));
                                    break;
                                case "inventor":
                                    DCore.CommonCADAdapter.Add((IXPlmCommonCADAdapter)Activator.CreateInstance(Type.GetTypeFromProgID("FenraTraInventorConnector.CInventor")));
                                    break;
                                case "autocad":
                                    DCore.CommonCADAdapter.Add((IXPlmCommonCADAdapter)Activator.CreateInstance(Type.GetTypeFromProgID("FenraTraAutoCADConnector.CAutoCAD")));
                                    break;
                                default:
                                    DCore.Log?.WriteInfo("CAD-System: '" + caxType.CadIdentifier + "' not supported yet!");
                                    break;
                            }
                        }
                        catch(Exception ex)
                        {
                            DCore.Log?.WriteError(ex.ToString());
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Handles a click in either context menu. It builds an input document whose child
        /// describes the clicked tree node, tags that child with a FenraTraWorkspaceSourceItem
        /// field, and hands the document to MenuCallbacks. File extension toggles on a workspace
        /// are handled here directly instead.
        /// </summary>
        private void RadTreeView_ItemClick(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            try 
            { 
                if ((sender is not RadContextMenu caller) || (caller == null))
                {
                    DCore.Log?.WriteWarning("Sender is not a RadContextMenu");
                    return;
                }

                RadTreeViewItem clicked = caller.GetClickedElement<RadTreeViewItem>();
                if (clicked == null)
                {
                    DCore.Log?.WriteWarning("WorkspaceCM.GetClickedElement<RadTreeViewItem>()");
                    return;
                }

                // The menu entries are bound data, so the clicked RadMenuItem's DataContext is the
                // FenraTraContextMenuItem.
                FenraTraContextMenuItem menuItem = (FenraTraContextMenuItem)((RadMenuItem)e.OriginalSource).DataContext;

                // The runtime type name of the node's data selects the branch below and is
                // recorded as the XType attribute.
                Type source = clicked.DataContext.GetType();
                IXPlmDocument pInput = new CXPlmDocumentClass()
                {
                    Children = new CXPlmDocumentCollectionClass()
                };
                IXPlmDocument document = com.fenratra.BelteDor.ContextMenue.MenuCallHelper.BuildGenericInputDocument(Config, pInput, InvokerTag);
                IXPlmDocument child = com.fenratra.BelteDor.ContextMenue.MenuCallHelper.ReadPublicWerteTypen(clicked.DataContext);
                // Its Value is set below to the clicked item itself, which
                // ReloadWorkspaceContextMenu and ReloadDirectoryContextMenu read back.
                IField sourceItem = new CFieldClass()
                {
                    Name = "FenraTraWorkspaceSourceItem",
                    Attributes = new CFieldCollectionClass()
                };
                sourceItem.Attributes.AddField("XType", source.Name);
                child.ParameterList.FieldCollection.Add(sourceItem);
                switch (source.Name)
                {
                    case "WorkspaceItem":
                        // A click inside the file extension submenu toggles one extension. Checked
                        // states are read before the toggle, so the clicked item is added when
                        // unchecked and removed when checked. The text before "<>", with spaces
                        // removed, is the key: ". prt <> Part" becomes ".prt".
                        if (menuItem.Parent?.Text.Text == DCore.FenraTraUtils.GetMessage(WSConfigModel.ContextMenuFileExtensionCaption))
                        {
                            List<string> selectedExtensions = [];
                            foreach (FenraTraContextMenuItem item in menuItem.Parent.SubItems)
                            {
                                if (item.IsChecked)
                                {
                                    selectedExtensions.Add(item.Text.Text.Split(new string[] { "<>" }, StringSplitOptions.None)[0].Replace(" ", ""));
                                }
                            }
                            if (!menuItem.IsChecked)
                            {
                                selectedExtensions.Add(menuItem.Text.Text.Split(new string[] { "<>" }, StringSplitOptions.None)[0].Replace(" ", ""));
                            }
                            else
                            {
                                selectedExtensions.Remove(menuItem.Text.Text.Split(new string[] { "<>" }, StringSplitOptions.None)[0].Replace(" ", ""));
                            }
                            // The new list is written to the workspace configuration and the
                            // workspace is reloaded; the menu callbacks are not invoked in this
                            // case.
                            WSConfigModel.XML_UpdateCAXTypes(((WorkspaceItem)clicked.DataContext).Name, selectedExtensions);
                            ReloadWorkspace(((WorkspaceItem)clicked.DataContext).Name);
                            return;
                        }
                        else
                        {
                            sourceItem.Value = clicked.DataContext as WorkspaceItem;
                        }
                        break;
                    case "DirectoryItem":
                        sourceItem.Value = clicked.DataContext as DirectoryItem;
                        break;
                }
                // The child is attached only after its source field has been filled; for other
                // data types the field has no value.
                pInput.Children.Add(child);
                MenuCallbacks.ExcecuteClick(menuItem, document);
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }
        /// <summary>
        /// Rebuilds the menu items each time a menu opens by creating a new MenuCall and loading,
        /// from Config, the table for the clicked node's type. The new MenuCall replaces
        /// MenuCallbacks, which the click and keyboard handlers then use.
        /// </summary>
        private void RadTreeView_Opening(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            try
            {
                if ((sender is not RadContextMenu caller) || (caller == null))
                {
                    DCore.Log?.WriteWarning("Sender is not a RadContextMenu");
                    return;
                }

                RadTreeViewItem clicked = caller.GetClickedElement<RadTreeViewItem>();
                if (clicked == null)
                {
                    DCore.Log?.WriteWarning("WorkspaceCM.GetClickedElement<RadTreeViewItem>()");
                    return;
                }

                // Passed along with the menu table so that menu shortcuts are routed to
                // ContextMenu_KeyboardCommandHandler.
                ExecutedRoutedEventHandler keyboardHandler = new(ContextMenu_KeyboardCommandHandler);
                MenuCallbacks = new MenuCall(DCore, this, InvokerTag, Config);
                Type source = clicked.DataContext.GetType();
                ObservableCollection<FenraTraContextMenuItem> ctx = new();
                // Any other data type leaves the menu items unchanged.
                switch (source.Name)
                {
                    case "WorkspaceItem":
                        MenuCallbacks.AddContextMenu(Config?.getTable(DCore.CDTNames.TableName_ContextMenuItems_WorkspaceCTRL), keyboardHandler);
                        // When the table is absent, no menu is registered under its name; a
                        // warning is logged and the menu keeps its previous items.
                        if (MenuCallbacks.ContextMenus.ContainsKey(DCore.CDTNames.TableName_ContextMenuItems_WorkspaceCTRL))
                        {
                            ctx = MenuCallbacks.ContextMenus[DCore.CDTNames.TableName_ContextMenuItems_WorkspaceCTRL];
                            WorkspaceCM.ItemsSource = ctx;
                            WorkspaceCM.Items.Refresh();
                        }
                        else
                        {
                            DCore.Log?.WriteWarning("!MenuCallbacks.ContextMenus.ContainsKey(dCore.CDTNames.TableName_ContextMenuItems_WorkspaceCTRL)");
                            return;
                        }
                        break;
                    case "DirectoryItem":
                        MenuCallbacks.AddContextMenu(Config?.getTable(DCore.CDTNames.TableName_ContextMenuItems_WorkspaceDirectoriesCTRL), keyboardHandler);
                        if (MenuCallbacks.ContextMenus.ContainsKey(DCore.CDTNames.TableName_ContextMenuItems_WorkspaceDirectoriesCTRL))
                        {
                            ctx = MenuCallbacks.ContextMenus[DCore.CDTNames.TableName_ContextMenuItems_WorkspaceDirectoriesCTRL];
                            WorkspaceDirectoryCM.ItemsSource = ctx;
                            WorkspaceDirectoryCM.Items.Refresh();
                        }
                        else
                        {
                            DCore.Log?.WriteWarning("!MenuCallbacks.ContextMenus.ContainsKey(dCore.CDTNames.TableName_ContextMenuItems_WorkspaceDirectoriesCTRL)");
                            return;
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }
        /// <summary>
        /// Runs the context menu item that matches a keyboard command, found by command name and
        /// text across all loaded menus. The document is built from the file list model's config
        /// rather than from a clicked node, so it carries no source item field.
        /// </summary>
        internal void ContextMenu_KeyboardCommandHandler(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                string commandName = ((RoutedUICommand)e.Command).Name;
                string commandText = ((RoutedUICommand)e.Command).Text;
                FenraTraContextMenuItem menuItem = null;
                foreach (KeyValuePair<string, ObservableCollection<FenraTraContextMenuItem>> ctxMenu in MenuCallbacks.ContextMenus)
                {
                    foreach (FenraTraContextMenuItem subMenuItem in ctxMenu.Value)
                    {
                        com.fenratra.BelteDor.ContextMenue.MenuCallHelper.FindContextMenuItem(subMenuItem, ref menuItem, commandName, commandText);
                        if (menuItem != null)
                        {
                            IXPlmDocument pInput = new CXPlmDocumentClass()
                            {
                                ParameterList = new CParameterListClass(),
                                Children = new CXPlmDocumentCollectionClass()
                            };
                            IXPlmDocument document = com.fenratra.BelteDor.ContextMenue.MenuCallHelper.BuildGenericInputDocument(FilesInWorkspaceCTRL?.Model?.Config, pInput, InvokerTag);
                            MenuCallbacks.ExcecuteClick(menuItem, document);
                            // The break leaves only the inner loop, so every menu in ContextMenus
                            // is still searched, and a match found in another menu runs as well.
                            menuItem = null;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }
        /// <summary>
        /// Asks for a new name, prefilled with the clicked workspace's current Name field, then
        /// renames the workspace in the configuration and, if that succeeds, in Workspaces. A
        /// missing old name, blank input or an unchanged name ends without changes.
        /// </summary>
        public void RenameWorkspace(IXPlmDocument pInput)
        {
            try
            {
                IXPlmUtilities utils = new CXPlmUtilitiesClass();
                utils.ReadXmlConfigurationFiles();

                string oldName = pInput.Children[1].ParameterList.FieldCollection.getItemByName2("Name");
                if (string.IsNullOrWhiteSpace(oldName))
                {
                    DCore.Log?.WriteWarning("string.IsNullOrWhiteSpace(oldName)");
                    return;
                }
                string newName = FenraTraInputBox.Show(utils.GetMessage("NDL0057"), "", oldName);
                if (string.IsNullOrWhiteSpace(newName))
                {
                    DCore.Log?.WriteWarning("string.IsNullOrWhiteSpace(newName)");
                    return;
                }
                if (oldName == newName)
                {
                    return;
                }

                // The in-memory item is renamed only when the configuration rename succeeds, which
                // keeps the two consistent.
                if (WSConfigModel.XML_RenameWorkspace(oldName, newName))
                {
                    List<WorkspaceItem> matches = Workspaces.Where(x => x.Name == oldName).ToList();
                    if (matches.Count == 1)
                    {
                        matches.First().Name = newName;
                    }
                }
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
            return;
        }
        public void DeleteWorkspace(IXPlmDocument pInput)
        {
            return;
        }
        /// <summary>
        /// Opens the dialog for adding a workspace; failures are logged instead of thrown.
        /// </summary>
        public void AddWorkspace(IXPlmDocument pInput)
        {
            try
            {
                WorkspaceUC_AddNew.Show();
            }
            catch(Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }
        /// <summary>
        /// Returns this control itself as the UI element exposed through context menu support.
        /// </summary>
        public object GetControl()
        {
            return this;
        }
        public void Refresh(IXPlmDocument pInput, List<string> refreshCallingMethods, IXPlmDocument runCallbackOutput = null)
        {
            return;
        }
        public event PropertyChangedEventHandler PropertyChanged;
        public void OnPropertyChanged(string propertyName)
        {
            // Copying the handler first means an unsubscribe between the check and the call cannot
            // lead to invoking null.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }


    }

}
