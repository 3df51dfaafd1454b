/*
 * Builds and runs a borderless WPF window with configured document tabs, a connection status bar
 * and an optional side discussion panel. The constructor reads settings from the parameter list.
 * InitDialog then builds the whole visual tree in code and registers one DocumentTabItem per
 * visible row of the DialogTabs table in tabDictionary, keyed by its ID. Callers push documents
 * into tabs by tab ID and switch the status bar between Connected, Disconnected and Connecting;
 * apart from Show and SetDocuments, these calls are queued on the window's dispatcher. Selecting a
 * row, or switching tabs, turns the selected row into an id through the SelectionChangedIdPath
 * setting and raises SelectedItemChanged, which feeds the discussion control.
 */
using System;
using System.Collections.Generic;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Windows.Forms;
using System.Windows;
using com.fenratra.BelteDor.TreeListView;

namespace com.fenratra.BelteDor.UserControls
{
    public class FenraTraCollaborationDialog
    {
        /// <summary>
        /// Win32 FlashWindow, used by Blink to flash the window's caption and taskbar entry once
        /// through its native handle.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32")]
        static extern int FlashWindow(IntPtr hwnd, bool bInvert);

        /// <summary>
        /// Raised only by clicks on the connect and disconnect buttons; the class does no
        /// connecting itself, and subscribers report the outcome back through SetConnectionState.
        /// </summary>
        public event EventHandler Connect;
        public event EventHandler Disconnect;

        /// <summary>
        /// Holds only the tabs whose IsVisible flag was true at construction, so every tab-ID
        /// lookup below silently does nothing for hidden or unknown IDs; a duplicate ID in
        /// DialogTabs makes Dictionary.Add throw during construction.
        /// </summary>
        private readonly Dictionary<string, DocumentTabItem> tabDictionary = new Dictionary<string, DocumentTabItem>();
        private readonly XPlmComDataTypes.IParameterList config;

        /// <summary>
        /// File names resolved under the graphics folder of util's root directory; a missing file
        /// leaves its image empty instead of failing.
        /// </summary>
        private const string ConnectIcon = "Connect_transparent_20x20.png";
        private const string DisconnetIcon = "Disconnect_transparent_20x20.png";
        private const string ConnectingIcon = "Reconfigure_transparent_20x20.png";

        private XPlmComConnector.IXPlmUtilities util = new XPlmComConnector.CXPlmUtilitiesClass();

        /// <summary>
        /// Kept in step with the window by WND_StateChanged and read by SwitchWindowState to decide
        /// which way to toggle.
        /// </summary>
        private bool isMinimized = false;

        /// <summary>
        /// Set true by Show and back to false when the window closes, so callers can tell whether
        /// the dialog is currently displayed.
        /// </summary>
        public bool IsOpen { get; private set; } = false;

        private CommonWND WND = null;
        private System.Windows.Controls.TabControl PagesTabControl = null;
        private System.Windows.Controls.Image connected = null;
        private System.Windows.Controls.Image disconnected = null;
        private System.Windows.Controls.Image connecting = null;
        private System.Windows.Controls.Button connectBtn = null;
        private System.Windows.Controls.Button disconnectBtn = null;
        private System.Windows.Controls.Border borderDiscussion = null;

        /// <summary>
        /// Read from configuration by SetProperties; it decides the starting window size and the
        /// initial state of the discussion panel and its toggle button.
        /// </summary>
        private bool discussionPanelCollapsed = true;

        private string title;
        private double dialogHeight;
        private double dialogWidth;

        private double discussionPanelHeight;
        private double discussionPanelWidth;

        /// <summary>
        /// Set only by SetWindowBinding when the window is bound to a native owner; Show then
        /// brings that owner to the top and SetWindowPosition places the dialog on the owner's
        /// screen.
        /// </summary>
        private IntPtr hWnd = IntPtr.Zero;
        private bool isHWndSet = false;
        /// <summary>
        /// Taken from the AdvancedRisizing setting; when false, toggling the discussion panel
        /// changes only the width and leaves the height and position alone.
        /// </summary>
        private bool resizeWindow = false;

        /// <summary>
        /// The SelectionChangedIdPath setting split on '@': one part names a field of the row
        /// document's field collection, and two parts name a structure and then a field inside it,
        /// so "A@B" reads field B of structure A. Any other count yields no id.
        /// </summary>
        private string[] idPath;
        /// <summary>
        /// Private event that funnels ids from both tab switches and row selections; its only
        /// subscriber is the discussion control handler added in InitDialog.
        /// </summary>
        private event EventHandler<string> SelectedItemChanged;

        public FenraTraCollaborationDialog(XPlmComDataTypes.IParameterList config)
        {
            Dialog d = new Dialog();
            this.config = config;
            // Runs before InitDialog, which takes the image root directory and every localized
            // caption and tooltip from util.
            util.ReadXmlConfigurationFiles();
            InitDialog();
        }

        /// <summary>
        /// Runs on the calling thread rather than through the dispatcher, so it must be called on
        /// the window's UI thread. The connectionState text is forwarded to SetConnectionState,
        /// which acts only on the three states it knows.
        /// </summary>
        public void Show(XPlmComDataTypes.IXPlmDocument contentDoc, string connectionState = "Disconnected")
        {
            if (contentDoc?.Children != null)
            {
                foreach (XPlmComDataTypes.IXPlmDocument doc in contentDoc.Children)
                {
                    // Each child document names its target tab in the TabID field; a missing value
                    // becomes an empty string, which matches a tab only if one was configured with
                    // an empty ID.
                    var tabId = doc?.ParameterList?.FieldCollection?.getItemByName2("TabID") ?? string.Empty;
                    if (tabDictionary.ContainsKey(tabId))
                    {
                        SetDocuments(tabId, doc);
                    }
                }
            }

            // Queued on the dispatcher, so when Show runs on the UI thread the status icons change
            // after WND.Show below has returned.
            SetConnectionState(connectionState);

            if (isHWndSet)
            {
                // Only happens when SetWindowBinding attached a native owner; the owner handle is
                // raised, not this dialog's own handle.
                Dialog.BringWindowToTop(hWnd);
            }
            WND.Show();
            IsOpen = true;
        }

        /// <summary>
        /// Uses the tracked flag rather than reading WindowState, so a maximized window, which
        /// WND_StateChanged resets to Normal, is treated as not minimized and gets minimized.
        /// </summary>
        public void SwitchWindowState() => WND.WindowState = isMinimized ? WindowState.Normal : WindowState.Minimized;

        /// <summary>
        /// Unlike the Add, Update and Remove methods, this is not marshalled to the dispatcher;
        /// Show relies on calling it directly.
        /// </summary>
        public void SetDocuments(string tabID, XPlmComDataTypes.IXPlmDocument doc)
        {
            if (tabDictionary.TryGetValue(tabID, out var tab))
            {
                tab.SetDocuments(doc);
            }
        }

        public void AddDocument(string tabID, string keyName, XPlmComDataTypes.IXPlmDocument doc)
        {
            // The tab lookup happens inside the queued action, when it runs on the UI thread, not
            // at the time of the call; an unknown tabID is dropped without notice.
            Action action = () =>
            {
                if (tabDictionary.TryGetValue(tabID, out var tab))
                {
                    tab.AddDocument(keyName, doc);
                }
            };
            // BeginInvoke returns at once, so this method may be called from any thread; actions
            // queued at the same priority run in the order they were queued, which keeps Add,
            // Update and Remove calls for one key in sequence.
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void UpdateDocument(string tabID, string keyname, XPlmComDataTypes.IXPlmDocument doc)
        {
            Action action = () =>
            {
                if (tabDictionary.TryGetValue(tabID, out var tab))
                {
                    tab.UpdateDocument(keyname, doc);
                }
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void RemoveDocument(string tabID, string keyName, XPlmComDataTypes.IXPlmDocument doc)
        {
            Action action = () =>
            {
                if (tabDictionary.TryGetValue(tabID, out var tab))
                {
                    tab.RemoveDocument(keyName, doc);
                }
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void SetConnectionState(string connectionState)
        {
            Action action = () =>
            {
                // The three states are matched by exact, case-sensitive string; any other value
                // queues an action that changes nothing. In the connected and disconnected states
                // each button is Hidden rather than Collapsed, so both keep their place in the
                // DockPanel and the text after them does not shift.
                if (connectionState == "Connected")
                {
                    connected.Visibility = System.Windows.Visibility.Visible;
                    disconnected.Visibility = System.Windows.Visibility.Hidden;
                    connecting.Visibility = System.Windows.Visibility.Hidden;

                    connectBtn.Visibility = System.Windows.Visibility.Hidden;
                    disconnectBtn.Visibility = System.Windows.Visibility.Visible;
                }
                else if (connectionState == "Disconnected")
                {
                    connected.Visibility = System.Windows.Visibility.Hidden;
                    disconnected.Visibility = System.Windows.Visibility.Visible;
                    connecting.Visibility = System.Windows.Visibility.Hidden;

                    connectBtn.Visibility = System.Windows.Visibility.Visible;
                    disconnectBtn.Visibility = System.Windows.Visibility.Hidden;
                }
                else if (connectionState == "Connecting")
                {
                    connected.Visibility = System.Windows.Visibility.Hidden;
                    disconnected.Visibility = System.Windows.Visibility.Hidden;
                    connecting.Visibility = System.Windows.Visibility.Visible;

                    // Collapsed, unlike the other states, takes the connect button out of the
                    // layout, so the hidden disconnect button moves into its slot and only the
                    // connecting icon shows.
                    connectBtn.Visibility = System.Windows.Visibility.Collapsed;
                    disconnectBtn.Visibility = System.Windows.Visibility.Hidden;
                }
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void Blink()
        {
            Action action = () =>
            {
                // The handle is read inside the dispatched action, at a point where the window has
                // normally been shown and has a native handle.
                WindowInteropHelper helper = new WindowInteropHelper(WND);
                FlashWindow(helper.Handle, true);
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void BringOnTop()
        {
            Action action = () =>
            {
                // Restores only from Minimized, because WND_StateChanged never lets the window
                // stay Maximized; it does not activate the window or change its Z order.
                if (WND.WindowState != WindowState.Normal)
                    WND.WindowState = WindowState.Normal;
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        public void SetSelectedTab(string tabID)
        {
            Action action = () =>
            {
                if (!tabDictionary.TryGetValue(tabID, out DocumentTabItem item))
                {
                    return;
                }

                // Skipping the assignment when the tab is already selected avoids a needless
                // SelectionChanged, which would re-send the current row's id to the discussion
                // control.
                if (PagesTabControl.SelectedItem == item)
                {
                    return;
                }

                // Setting SelectedItem raises PagesTabControl_SelectionChanged, which forwards the
                // id of the row selected in the new tab.
                PagesTabControl.SelectedItem = item;
            };
            WND.Dispatcher.BeginInvoke(DispatcherPriority.Normal, action);
        }

        #region private Functions

        private void InitDialog()
        {
            string imageDir = util.GetRootDir() + @"graphics\";
            // Must run before the window is created because the title, both sizes and the
            // discussion panel flag below all come from it.
            SetProperties();

            WND = new CommonWND();
            WND.Title = title;
            WND.Height = dialogHeight;
            // Minimum sizes are fixed here and not configurable; the configured height and width
            // act only as starting values.
            WND.MinHeight = 300;
            WND.Width = dialogWidth;
            WND.MinWidth = 400;
            WND.ResizeMode = ResizeMode.CanResizeWithGrip;
            WND.SizeToContent = SizeToContent.Manual;
            WND.WindowStartupLocation = WindowStartupLocation.Manual;
            // With no system chrome, FenraTraTitleBar supplies the minimize and close buttons, and
            // WND_MouseDown makes the window draggable.
            WND.WindowStyle = WindowStyle.None;
            WND.ShowInTaskbar = true;

            WND.Closed += WND_Closed;
            WND.MouseDown += WND_MouseDown;
            WND.StateChanged += WND_StateChanged;

            // TryFindResource returns null for a missing key, so a missing style leaves the
            // control with default WPF styling instead of throwing.
            var borderStyle = WND.TryFindResource("FENRATRA_WND_Border") as Style;
            var tabStyle = WND.TryFindResource("FenraTraTabControl") as Style;
            var tabItemStyle = WND.TryFindResource("FenraTraTabItem") as Style;
            var buttonStyle = WND.TryFindResource("FenraTraButton_WHITE") as Style;
            var discussionStyle = WND.TryFindResource("FENRATRA_SideBarButton") as Style;
            var strongBorderBrush = WND.TryFindResource("FENRATRA_STRONGBRUSCH") as System.Windows.Media.Brush;

            // Layout: the outer border holds a two-row grid with the title bar above and
            // contentGrid below. contentGrid has the tab area in column 0 and, only when a
            // discussion control is configured, the discussion panel in an extra column 1. The tab
            // area is a grid with the tabs in a star row and the status bar in an auto row.
            System.Windows.Controls.Border wndBorder = new System.Windows.Controls.Border();
            wndBorder.Style = borderStyle;
            wndBorder.BorderThickness = new Thickness(1);
            WND.Content = wndBorder;

            System.Windows.Controls.Grid wndGrid = new System.Windows.Controls.Grid();
            wndGrid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition() { Height = new GridLength(1, GridUnitType.Auto) });
            wndGrid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
            wndBorder.Child = wndGrid;

            var fenratraTitleBar = new FenraTraTitleBar();
            fenratraTitleBar.Title = title;
            fenratraTitleBar.Visibility = Visibility.Visible;
            fenratraTitleBar.WindowMinButton.IsEnabled = true;
            fenratraTitleBar.WindowMinButton.Visibility = Visibility.Visible;
            // The right margin keeps the minimize button clear of the close button, since the
            // collapsed maximize button leaves its slot empty.
            fenratraTitleBar.WindowMinButton.Margin = new Thickness(0, 0, 30, 0);
            fenratraTitleBar.WindowMinButton.Click += BtnMin_Click;
            fenratraTitleBar.WindowCloseButton.IsEnabled = true;
            fenratraTitleBar.WindowCloseButton.Visibility = Visibility.Visible;
            fenratraTitleBar.WindowCloseButton.Click += BtnCancel_Click;
            fenratraTitleBar.WindowMaxButton.IsEnabled = false;
            fenratraTitleBar.WindowMaxButton.Visibility = Visibility.Collapsed;

            fenratraTitleBar.SetValue(System.Windows.Controls.Grid.RowProperty, 0);
            wndGrid.Children.Add(fenratraTitleBar);

            System.Windows.Controls.Grid contentGrid = new System.Windows.Controls.Grid();
            contentGrid.ColumnDefinitions.Add(new System.Windows.Controls.ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });
            contentGrid.SetValue(System.Windows.Controls.Grid.RowProperty, 1);
            wndGrid.Children.Add(contentGrid);

            System.Windows.Controls.Grid mainGrid = new System.Windows.Controls.Grid();
            mainGrid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
            mainGrid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition() { Height = new GridLength(1, GridUnitType.Auto) });
            mainGrid.SetValue(System.Windows.Controls.Grid.ColumnProperty, 0);
            contentGrid.Children.Add(mainGrid);

            PagesTabControl = new System.Windows.Controls.TabControl();
            PagesTabControl.Margin = new Thickness(0, 10, 0, 0);
            PagesTabControl.Style = tabStyle;
            PagesTabControl.SelectionChanged += PagesTabControl_SelectionChanged;
            PagesTabControl.SetValue(System.Windows.Controls.Grid.RowProperty, 0);
            mainGrid.Children.Add(PagesTabControl);

            // Each row of the DialogTabs table describes one tab, and rows are added in table
            // order, which sets the tab order. A row whose IsVisible is not "true" or "1" gets no
            // tab and no dictionary entry.
            XPlmComDataTypes.ITable parameterTabs = config.getTable("DialogTabs");

            foreach (XPlmComDataTypes.IFieldCollection item in parameterTabs.FieldCollectionTable)
            {
                if (BoolFromString(item.getItemByName2("IsVisible")))
                {
                    var tab = new DocumentTabItem(item, config);
                    tab.Style = tabItemStyle;
                    // Row selections inside the tab reach OnSelectedItemChanged and then
                    // SelectedItemChanged.
                    tab.ItemChanged += OnSelectedItemChanged;
                    tabDictionary.Add(tab.ID, tab);
                    PagesTabControl.Items.Add(tab);
                }
            }

            System.Windows.Controls.Border borderConnectionControls = new System.Windows.Controls.Border();
            borderConnectionControls.BorderBrush = strongBorderBrush;
            borderConnectionControls.BorderThickness = new Thickness(0, 1, 0, 0);
            borderConnectionControls.Padding = new Thickness(0, 5, 0, 5);
            borderConnectionControls.SetValue(System.Windows.Controls.Grid.RowProperty, 1);
            mainGrid.Children.Add(borderConnectionControls);

            // Children docked Left line up in the order they are added: the three status icons
            // (only one visible at a time), then the two buttons. The user block is docked Right
            // before the server block is added. Because DockPanel fills with its last child by
            // default, the server block takes the remaining width in the middle.
            System.Windows.Controls.DockPanel connectionGrid = new System.Windows.Controls.DockPanel();
            borderConnectionControls.Child = connectionGrid;

            connected = new System.Windows.Controls.Image();
            connected.Height = 20;
            connected.Width = 20;
            connected.Margin = new Thickness(5, 0, 5, 0);
            connected.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
            connected.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            connected.ToolTip = util.GetMessage("NDL0264");
            connected.Source = GetImage(imageDir + ConnectIcon);
            // Only the disconnected icon starts visible, matching the default state passed to
            // Show, and both buttons stay visible until the first SetConnectionState action runs.
            connected.Visibility = System.Windows.Visibility.Hidden;
            connected.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(connected);

            disconnected = new System.Windows.Controls.Image();
            disconnected.Height = 20;
            disconnected.Width = 20;
            disconnected.Margin = new Thickness(5, 0, 5, 0);
            disconnected.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
            disconnected.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            disconnected.ToolTip = util.GetMessage("NDL0265");
            disconnected.Source = GetImage(imageDir + DisconnetIcon);
            disconnected.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(disconnected);

            connecting = new System.Windows.Controls.Image();
            connecting.Height = 20;
            connecting.Width = 20;
            connecting.Margin = new Thickness(5, 0, 5, 0);
            connecting.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
            connecting.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            connecting.ToolTip = util.GetMessage("NDL0266");
            connecting.Source = GetImage(imageDir + ConnectingIcon);
            connecting.Visibility = System.Windows.Visibility.Hidden;
            connecting.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(connecting);

            connectBtn = new System.Windows.Controls.Button();
            connectBtn.Width = 80;
            connectBtn.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            connectBtn.Style = buttonStyle;
            connectBtn.Content = util.GetMessage("NDL0065");
            connectBtn.Background = (System.Windows.Media.SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFrom("#49CE6E");
            connectBtn.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromScRgb(1f, 1f, 1f, 1f));
            connectBtn.Margin = new Thickness(5, 0, 0, 0);
            connectBtn.Padding = new Thickness(5, 3, 5, 3);
            connectBtn.Click += ConnectBtn_Click;
            connectBtn.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(connectBtn);

            disconnectBtn = new System.Windows.Controls.Button();
            disconnectBtn.Width = 80;
            disconnectBtn.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            disconnectBtn.Style = buttonStyle;
            disconnectBtn.Content = util.GetMessage("NDL0066");
            disconnectBtn.Background = (System.Windows.Media.SolidColorBrush)new System.Windows.Media.BrushConverter().ConvertFrom("#FF4E6D");
            disconnectBtn.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromScRgb(1f, 1f, 1f, 1f));
            disconnectBtn.Margin = new Thickness(5, 0, 0, 0);
            disconnectBtn.Padding = new Thickness(5, 3, 5, 3);
            disconnectBtn.Click += DisconnectBtn_Click;
            disconnectBtn.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(disconnectBtn);

            System.Windows.Controls.TextBlock userTextBlock = new System.Windows.Controls.TextBlock();
            userTextBlock.Padding = new Thickness(5);
            userTextBlock.Margin = new Thickness(5, 0, 5, 0);
            userTextBlock.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            userTextBlock.Inlines.Add(new Bold(new Run(util.GetMessage("NDL0267") + ": ")));
            userTextBlock.Inlines.Add(new Run(config.FieldCollection.getItemByName2("UserName")));
            userTextBlock.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Right);
            connectionGrid.Children.Add(userTextBlock);

            System.Windows.Controls.TextBlock serverTextBlock = new System.Windows.Controls.TextBlock();
            serverTextBlock.Padding = new Thickness(5);
            serverTextBlock.Inlines.Add(new Bold(new Run("Server: ")));
            serverTextBlock.Inlines.Add(new Run(config.FieldCollection.getItemByName2("ServerUrl")));
            serverTextBlock.SetValue(System.Windows.Controls.DockPanel.DockProperty, System.Windows.Controls.Dock.Left);
            connectionGrid.Children.Add(serverTextBlock);

            // The control object is passed in through the configuration as the Value of the
            // DiscussionControl field. Anything that is not a ContentControl, including null,
            // leaves the window without a discussion panel, toggle button or subscriber to
            // SelectedItemChanged.
            object discussionControlValue = config?.FieldCollection?.getItemByName("DiscussionControl")?.Value;

            if (discussionControlValue is System.Windows.Controls.ContentControl discussionControl)
            {
                // The dynamic call is bound at run time, so the control's DataContext must expose
                // an UpdateDocumentId method that accepts the id string, otherwise the binder
                // throws when the first id arrives.
                SelectedItemChanged += (object sender, string id) => { ((dynamic)discussionControlValue).DataContext.UpdateDocumentId(id); };

                // With default settings and the panel initially expanded, the window starts at 600
                // + 400 = 1000 wide and 600 high; when collapsed, it keeps the 600 by 400 dialog
                // size. This runs whatever the AdvancedRisizing setting says.
                WND.Width += discussionPanelCollapsed ? 0 : discussionPanelWidth;
                WND.Height = discussionPanelCollapsed ? WND.Height : discussionPanelHeight;

                contentGrid.ColumnDefinitions.Add(new System.Windows.Controls.ColumnDefinition() { Width = new GridLength(1, GridUnitType.Auto) });

                // The narrow toggle sits at the right edge of row 0 of the tab area, over the tab
                // control, next to the panel it opens.
                System.Windows.Controls.Primitives.ToggleButton btnDiscussion = new System.Windows.Controls.Primitives.ToggleButton();
                btnDiscussion.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                btnDiscussion.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                btnDiscussion.Height = 40;
                btnDiscussion.Width = 15;
                btnDiscussion.Style = discussionStyle;
                btnDiscussion.BorderThickness = new Thickness(1, 1, 0, 1);
                btnDiscussion.IsChecked = !discussionPanelCollapsed;
                btnDiscussion.Checked += ButtonDiscussion_Checked;
                btnDiscussion.Unchecked += ButtonDiscussion_Unchecked;
                btnDiscussion.SetValue(System.Windows.Controls.Grid.RowProperty, 0);
                mainGrid.Children.Add(btnDiscussion);

                borderDiscussion = new System.Windows.Controls.Border();
                borderDiscussion.BorderBrush = strongBorderBrush;
                borderDiscussion.BorderThickness = new Thickness(1, 0, 0, 0);
                // A fixed width inside the Auto column, so the column takes exactly the discussion
                // panel width; the handlers add or remove that same width on the window so the tab
                // area keeps its size.
                borderDiscussion.Width = discussionPanelWidth;
                borderDiscussion.Child = discussionControl;
                borderDiscussion.Visibility = discussionPanelCollapsed ? System.Windows.Visibility.Collapsed : System.Windows.Visibility.Visible;
                borderDiscussion.SetValue(System.Windows.Controls.Grid.ColumnProperty, 1);
                contentGrid.Children.Add(borderDiscussion);
            }

            // Binding comes before positioning because SetWindowPosition uses the owner set here
            // to choose the screen.
            SetWindowBinding();
            SetWindowPosition();
        }

        /// <summary>
        /// Every value falls back when missing or unparsable: text values become null or false, and
        /// sizes default to 400 high by 600 wide for the dialog and 600 high by 400 wide for the
        /// discussion panel. A DialogHeight of "abc", for example, yields 400.
        /// </summary>
        private void SetProperties()
        {
            title = config?.FieldCollection?.getItemByName2("Title");
            discussionPanelCollapsed = BoolFromString(config?.FieldCollection?.getItemByName2("DiscussionPanelCollapsed"));
            resizeWindow = BoolFromString(config?.FieldCollection?.getItemByName2("AdvancedRisizing"));
            idPath = config?.FieldCollection?.getItemByName2("SelectionChangedIdPath")?.Split('@');

            string dialogHeightString = config?.FieldCollection?.getItemByName2("DialogHeight") ?? string.Empty;
            dialogHeight = double.TryParse(dialogHeightString, out double dHeight) ? dHeight : 400;

            string dialogWidthString = config?.FieldCollection?.getItemByName2("DialogWidth") ?? string.Empty;
            dialogWidth = double.TryParse(dialogWidthString, out double dWidth) ? dWidth : 600;

            string discussionPanelHeightString = config?.FieldCollection?.getItemByName2("DiscussionPanelHeight") ?? string.Empty;
            discussionPanelHeight = double.TryParse(discussionPanelHeightString, out double dpHeight) ? dpHeight : 600;

            string discussionPanelWidthString = config?.FieldCollection?.getItemByName2("DiscussionPanelWidth") ?? string.Empty;
            discussionPanelWidth = double.TryParse(discussionPanelWidthString, out double dpWidth) ? dpWidth : 400;
        }

        private BitmapImage GetImage(string path)
        {
            // A missing file yields null, which leaves the Image control blank instead of throwing
            // during construction.
            if (!System.IO.File.Exists(path))
            {
                return null;
            }

            var bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            bitmapImage.UriSource = new Uri(path, UriKind.Absolute);
            bitmapImage.EndInit();
            // Freezing after EndInit makes the bitmap read-only, so it can be used from threads
            // other than the one that loaded it.
            bitmapImage.Freeze();
            return bitmapImage;
        }

        private void SetWindowBinding()
        {
            IntPtr nativeOwnerWND = IntPtr.Zero;
            // An unparsable or absent handle leaves owner at 0, which falls back to the current
            // foreground window.
            long.TryParse(config.FieldCollection.getItemByName2("ParentWNDHandle"), out long owner);

            if (owner != 0)
            {
                nativeOwnerWND = new IntPtr(owner);
            }
            else
            {
                nativeOwnerWND = Dialog.GetForegroundWindow();
            }

            WindowInteropHelper helper = new WindowInteropHelper(WND);

            if (helper == null)
            {
                return;
            }

            // Only when no owner handle could be found at all does the window stay unbound.
            if (nativeOwnerWND.ToInt64() == 0)
            {
                return;
            }

            string optionsString = config.getFieldFromStructureCollection("WindowBinding", "Options")?.StringValue;
            // Binding is opt-in: only a WindowBinding/Options value of "true" or "1" makes the
            // native window the owner. Otherwise the handle is discarded, and isHWndSet stays
            // false.
            if (BoolFromString(optionsString))
            {
                // Setting Owner through the interop helper works before the WPF window has its own
                // handle, so it is done during construction, before Show.
                helper.Owner = nativeOwnerWND;
                hWnd = nativeOwnerWND;
                isHWndSet = true;
            }
        }

        private void SetWindowPosition()
        {
            // The primary screen's working area, which excludes the taskbar, is used unless an
            // owner was bound and its screen can be found.
            System.Drawing.Rectangle rectangle = Screen.PrimaryScreen.WorkingArea;

            if (isHWndSet)
            {
                WindowInteropHelper helper = new WindowInteropHelper(WND);
                Screen screen = Screen.FromHandle(helper.Owner);
                if (screen != null)
                {
                    rectangle = screen.WorkingArea;
                }
            }

            // Places the window in the bottom-right corner of the working area with a 10-unit gap.
            // For a working area ending at 1920 by 1040 and a 600 by 400 window, Left is 1310 and
            // Top is 630.
            WND.Left = rectangle.Right - WND.Width - 10;
            WND.Top = rectangle.Bottom - WND.Height - 10;
        }

        /// <summary>
        /// The parameter shadows the field of the same name and states the panel's new state; the
        /// height switches between the dialog height and the panel height, and the window is then
        /// moved back into the bottom-right corner so the new height stays on screen.
        /// </summary>
        private void ResizeWindow(bool discussionPanelCollapsed)
        {
            if(!resizeWindow)
            {
                return;
            }

            if (discussionPanelCollapsed)
            {
                WND.Height = dialogHeight;
            }
            else
            {
                WND.Height = discussionPanelHeight;
            }

            SetWindowPosition();
        }
        #endregion

        #region EventHandler

        private void ButtonDiscussion_Unchecked(object sender, RoutedEventArgs e)
        {
            if (borderDiscussion == null)
            {
                return;
            }

            borderDiscussion.Visibility = System.Windows.Visibility.Collapsed;
            // The width changes even when AdvancedRisizing is off, mirroring the width added in
            // ButtonDiscussion_Checked so the tab area keeps its size; the height and position
            // change only through ResizeWindow.
            WND.Width -= discussionPanelWidth;
            ResizeWindow(true);
        }

        private void ButtonDiscussion_Checked(object sender, RoutedEventArgs e)
        {
            if (borderDiscussion == null)
            {
                return;
            }

            borderDiscussion.Visibility = System.Windows.Visibility.Visible;
            WND.Width += discussionPanelWidth;
            ResizeWindow(false);
        }

        /// <summary>
        /// Re-sends the id of the row already selected in the newly shown tab, so the discussion
        /// control follows tab switches and not only row clicks. A tab with no selected row, or a
        /// row without an id, raises nothing.
        /// </summary>
        private void PagesTabControl_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (!(PagesTabControl.SelectedItem is DocumentTabItem tabItem))
            {
                return;
            }

            if (!(tabItem.GetSelectedDocument() is RowData document))
            {
                return;
            }

            if (idPath == null)
            {
                return;
            }

            string id = null;
            if (idPath.Length == 1)
            {
                // The same extraction as in DocumentTabItem.TreeListView_SelectionChanged; both
                // read the same SelectionChangedIdPath setting, so both sources give the
                // discussion control the same kind of id.
                id = document?.CurrentDocument?.ParameterList?.FieldCollection?.getItemByName2(idPath[0]);
            }
            else if (idPath.Length == 2)
            {
                id = document?.CurrentDocument?.ParameterList?.getStructure(idPath[0])?.FieldCollection?.getItemByName2(idPath[1]);
            }

            if (string.IsNullOrWhiteSpace(id))
            {
                return;
            }

            OnSelectedItemChanged(this, id);
        }

        private void ConnectBtn_Click(object sender, RoutedEventArgs e) => Connect?.Invoke(this, EventArgs.Empty);

        private void DisconnectBtn_Click(object sender, RoutedEventArgs e) => Disconnect?.Invoke(this, EventArgs.Empty);

        private void WND_StateChanged(object sender, EventArgs e)
        {
            // Maximized is never kept: it is reset to Normal and counted as not minimized, which
            // matches the hidden maximize button.
            switch (WND.WindowState)
            {
                case WindowState.Normal:
                    isMinimized = false;
                    break;
                case WindowState.Minimized:
                    isMinimized = true;
                    break;
                case WindowState.Maximized:
                    WND.WindowState = WindowState.Normal;
                    isMinimized = false;
                    break;
            }
        }

        private void WND_Closed(object sender, EventArgs e)
        {
            IsOpen = false;
        }

        private void WND_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            try
            {
                // DragMove on a left-button press lets the borderless window be moved by dragging
                // anywhere that does not handle the mouse itself.
                if (e.ChangedButton == System.Windows.Input.MouseButton.Left)
                {
                    ((Window)sender).DragMove();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void BtnMin_Click(object sender, RoutedEventArgs e)
        {
            WND.WindowState = WindowState.Minimized;
        }

        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            WND.Close();
        }

        #region Event Invoker

        /// <summary>
        /// Shared entry point for ids from tab items and from tab switches; it re-raises them with
        /// the dialog, not the tab, as sender.
        /// </summary>
        private void OnSelectedItemChanged(object sender, string id)
        {
            SelectedItemChanged?.Invoke(this, id);
        }

        #endregion

        #endregion

        /// <summary>
        /// Trims and lowercases before comparing, so " True " and "1" are true, while null, empty,
        /// "yes" or "0" are false.
        /// </summary>
        private static bool BoolFromString(string value)
        {
            value = value?.Trim()?.ToLower();
            return value == "true" || value == "1";
        }

        #region private DocumentTabItem

        /// <summary>
        /// One tab built from one DialogTabs row. It hosts a tree list view with its own parameter
        /// list and reports the id of newly selected rows through ItemChanged.
        /// </summary>
        private class DocumentTabItem : System.Windows.Controls.TabItem
        {
            public string ID { get; }

            private readonly string[] idPath;
            private readonly TreeListViewChangeHelper tlvHelper;
            public event EventHandler<string> ItemChanged;

            public DocumentTabItem(XPlmComDataTypes.IFieldCollection tabConfig, XPlmComDataTypes.IParameterList config)
            {
                ID = tabConfig.getItemByName2("ID");
                Header = tabConfig.getItemByName2("Caption");
                // Only "true" or "1" enable the tab; a disabled tab is still listed and still
                // accepts documents.
                IsEnabled = BoolFromString(tabConfig.getItemByName2("IsEnabled"));

                idPath = config?.FieldCollection?.getItemByName2("SelectionChangedIdPath")?.Split('@');

                //Copy Columns Table with actual Colums
                string columnsTableName = tabConfig.getItemByName2("ColumnDefinition");
                // The per-tab parameter list is built from clone() results of the shared
                // collections plus two new tables. The tree list view finds them under the fixed
                // names "Columns" and "ContextMenuItems", whatever the source tables in the row
                // are called.
                XPlmComDataTypes.ITable columns = new XPlmComDataTypes.CTableClass();
                columns.Name = "Columns";
                columns.FieldCollectionTable = config.getTable(columnsTableName).FieldCollectionTable.clone();

                //Copy Context-Menu Items
                string contextMenuTableName = tabConfig.getItemByName2("ContextMenuDefinition");
                XPlmComDataTypes.ITable table = new XPlmComDataTypes.CTableClass();
                table.Name = "ContextMenuItems";
                table.FieldCollectionTable = config.getTable(contextMenuTableName).FieldCollectionTable.clone();

                XPlmComDataTypes.IParameterList customConfig = new XPlmComDataTypes.CParameterListClass();
                customConfig.FieldCollection = config.FieldCollection.clone();
                customConfig.StructureCollection = config.StructureCollection.clone();
                customConfig.TableCollection.Add(columns);
                customConfig.TableCollection.Add(table);

                // The view starts from an empty root document with an empty child collection; its
                // content arrives later through tlvHelper.
                XPlmComDataTypes.IXPlmDocument rootDoc = new XPlmComDataTypes.CXPlmDocumentClass();
                rootDoc.Children = new XPlmComDataTypes.CXPlmDocumentCollectionClass();

                Core core = new Core();
                core.PLMUser = config?.FieldCollection?.getItemByName2("UserName");
                core.SetProperties(customConfig);

                var treeListView = new FenraTraUITreeListView(true);
                treeListView.Margin = new Thickness(1, 5, 1, 1);
                treeListView.InitTreeListView(core, customConfig, rootDoc);
                treeListView.m_TreeListViewControl.SelectionChanged += TreeListView_SelectionChanged;
                Content = treeListView;

                // Created after InitTreeListView so the helper wraps a fully initialized view;
                // every document call on this tab goes through it.
                tlvHelper = new TreeListViewChangeHelper(treeListView);
            }

            public void SetDocuments(XPlmComDataTypes.IXPlmDocument doc)
            {
                tlvHelper.SetDocuments(doc);
            }

            public void AddDocument(string keyName, XPlmComDataTypes.IXPlmDocument fenratraDocument)
            {
                tlvHelper.AddDocument(keyName, fenratraDocument);
            }

            public void UpdateDocument(string keyName, XPlmComDataTypes.IXPlmDocument fenratraDocument)
            {
                tlvHelper.UpdateDocument(keyName, fenratraDocument);
            }

            public void RemoveDocument(string keyName, XPlmComDataTypes.IXPlmDocument fenratraDocument)
            {
                tlvHelper.RemoveDocument(keyName, fenratraDocument);
            }

            public RowData GetSelectedDocument()
            {
                return tlvHelper.GetSelectedDocument();
            }

            private void TreeListView_SelectionChanged(object sender, Telerik.Windows.Controls.SelectionChangeEventArgs e)
            {
                // Only the first newly added row is used, so with several rows selected at once
                // only one id is reported; deselection alone (no added items) reports nothing.
                if (e?.AddedItems == null)
                {
                    return;
                }

                if (e.AddedItems.Count < 1)
                {
                    return;
                }

                if (!(e.AddedItems[0] is RowData document))
                {
                    return;
                }

                if (idPath == null)
                {
                    return;
                }

                string id = null;
                if (idPath.Length == 1)
                {
                    id = document?.CurrentDocument?.ParameterList?.FieldCollection?.getItemByName2(idPath[0]);
                }
                else if (idPath.Length == 2)
                {
                    id = document?.CurrentDocument?.ParameterList?.getStructure(idPath[0])?.FieldCollection?.getItemByName2(idPath[1]);
                }

                if (string.IsNullOrWhiteSpace(id))
                {
                    return;
                }

                // Reaches the dialog's OnSelectedItemChanged, which was subscribed when the tab
                // was created in InitDialog.
                ItemChanged?.Invoke(this, id);
            }
        }
        #endregion
    }
}
