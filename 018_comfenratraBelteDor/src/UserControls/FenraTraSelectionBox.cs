/*
 * Shows a borderless modal WPF window with one labelled combo box per structure in a structure
 * collection, and returns a document recording the field picked in each. Every selection change
 * replaces that structure's entry in the result document's parameter list, so the document always
 * holds the latest pick per structure name. OK and Enter close the window with the document,
 * Cancel returns null, and a left-button drag moves the window, since it has no system frame.
 */
using com.fenratra.BelteDor.UserControls;
using System;
using XPlmComConnector;
using XPlmComDataTypes;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Runtime.InteropServices;

namespace com.fenratra.BelteDor.UserControls
{
    public class FenraTraSelectionBox
    {
        [DllImport("User32.dll")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        /// <summary>
        /// The window of the current Show call. The click and key handlers set its DialogResult to
        /// end the modal loop.
        /// </summary>
        private CommonWND WND { get; set; }

        /// <summary>
        /// Result document, created in the constructor with an empty parameter list and filled by
        /// CBX_SelectionChanged. Cancel sets it to null.
        /// </summary>
        private IXPlmDocument Selection { get; set; }

        static FenraTraSelectionBox()
        {
            new Dialog();
        }

        public FenraTraSelectionBox()
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            doc.ParameterList = new CParameterListClass();
            this.Selection = doc;
        }

        /// <summary>
        /// Builds and shows the window modally and blocks until a handler sets DialogResult. It
        /// then returns the picks, or null after Cancel. With a non-zero parentWNDHandle the window
        /// is owned by that native window.
        /// </summary>
        public IXPlmDocument Show(string WindowTitle, IStructureCollection SelectionLists, IntPtr parentWNDHandle = new IntPtr())
        {
            this.WND = new CommonWND();

            // TryFindResource returns null for a missing key, and the as cast gives null for a
            // non-Style resource, so a missing style leaves the control at its default look.
            Style FenraTraButton_BLUE = this.WND.TryFindResource("FenraTraButton_BLUE") as Style;
            Style FENRATRA_WND_Border = this.WND.TryFindResource("FENRATRA_WND_Border") as Style;
            Style fenraTraComboBoxStyle = this.WND.TryFindResource("FENRATRAComboBox") as Style;
            Style fenraTraTextBoxStyle = this.WND.TryFindResource("FenraTraTextBox") as Style;
            this.WND.MaxHeight = 400;
            this.WND.Title = WindowTitle;
            this.WND.ResizeMode = ResizeMode.NoResize;
            this.WND.SizeToContent = SizeToContent.WidthAndHeight;
            // With WindowStyle None there is no system caption, so dragging is handled in
            // WND_MouseDown and the title bar's own buttons are hidden below.
            this.WND.WindowStyle = WindowStyle.None;
            this.WND.AllowsTransparency = true;
            this.WND.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            this.WND.KeyDown += WND_KeyDown;
            this.WND.MouseDown += WND_MouseDown;


            Border root_border = new Border();

            var scrollviewer = new System.Windows.Controls.ScrollViewer();

            scrollviewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;

            var titleBar = new FenraTraTitleBar();
            titleBar.Title = WindowTitle;
            titleBar.Visibility = Visibility.Visible;
            titleBar.Margin = new Thickness(0, 0, 0, 10);
            titleBar.WindowMinButton.IsEnabled = false;
            titleBar.WindowMinButton.Visibility = Visibility.Collapsed;
            titleBar.WindowCloseButton.IsEnabled = false;
            titleBar.WindowCloseButton.Visibility = Visibility.Collapsed;
            titleBar.WindowMaxButton.IsEnabled = false;
            titleBar.WindowMaxButton.Visibility = Visibility.Collapsed;

            Grid root_grid = new Grid();
            StackPanel s_root = new StackPanel();
            s_root.Margin = new Thickness(0);
            scrollviewer.Content = s_root;



            s_root.Children.Add(titleBar);

            foreach (IStructure _s in SelectionLists)
            {
                TextBlock txt_Header = new TextBlock()
                {
                    Text = _s.Name,
                    TextWrapping = TextWrapping.Wrap,
                    Margin = new Thickness(0, 0, 10, 0),
                    HorizontalAlignment = HorizontalAlignment.Right,
                };

                ComboBox cbx = new ComboBox()
                {
                    Width = 150,
                    Style = fenraTraComboBoxStyle,
                    VerticalAlignment = VerticalAlignment.Top,
                };

                // Each item shows the field's string value and keeps the field itself in Tag. The
                // combo keeps its structure in Tag, so the change handler can rebuild the pick
                // from both.
                foreach (IField field in _s.FieldCollection)
                {
                    ComboBoxItem item = new ComboBoxItem();
                    item.Content = field.StringValue;
                    item.Tag = field;

                    cbx.Tag = _s;
                    cbx.Items.Add(item);
                }

                // The handler is attached before SelectedIndex is set, so selecting the first item
                // already fires it. Each structure therefore has an entry in the result even if
                // the user never touches its combo box.
                cbx.SelectionChanged += CBX_SelectionChanged;
                cbx.SelectedIndex = 0;

                StackPanel rootitem = new StackPanel()
                {
                    Orientation = Orientation.Horizontal,
                    Margin = new Thickness(10, 5, 10, 5),
                    HorizontalAlignment = HorizontalAlignment.Right
                };

                rootitem.Children.Add(txt_Header);
                rootitem.Children.Add(cbx);

                s_root.Children.Add(rootitem);
            }




            DockPanel dockPanel = new DockPanel()
            {
                Margin = new Thickness(10, 5, 10, 10),
                FlowDirection = System.Windows.FlowDirection.LeftToRight,
                LastChildFill = true,
            };


            Button button_OK = new Button();
            button_OK.Content = "OK";
            button_OK.Width = 70;
            button_OK.Style = FenraTraButton_BLUE;
            button_OK.Click += BTN_OK_CLICK;
            button_OK.Margin = new Thickness(0, 0, 0, 0);
            DockPanel.SetDock(button_OK, Dock.Right);
            button_OK.HorizontalAlignment = HorizontalAlignment.Right;

            Button button_CANCEL = new Button();
            DockPanel.SetDock(button_CANCEL, Dock.Right);
            button_CANCEL.HorizontalAlignment = HorizontalAlignment.Right;
            button_OK.Margin = new Thickness(0, 0, 10, 0);
            button_CANCEL.Content = "CANCEL";
            button_CANCEL.Width = 70;
            button_CANCEL.Style = FenraTraButton_BLUE;
            button_CANCEL.Click += BTN_CANCEL_CLICK;

            // Both buttons dock right, and the later child sits further left, so OK ends up left
            // of CANCEL.
            dockPanel.Children.Add(button_CANCEL);
            dockPanel.Children.Add(button_OK);

            s_root.Children.Add(dockPanel);
            root_grid.Children.Add(scrollviewer);

            root_border.Child = root_grid;
            root_border.Style = FENRATRA_WND_Border;
            root_border.BorderThickness = new Thickness(1);
            this.WND.Content = root_border;

            if (parentWNDHandle != IntPtr.Zero)
            {
                // WindowInteropHelper gives the WPF window a native owner, which keeps it above
                // that window while it is modal.
                WindowInteropHelper h = new WindowInteropHelper(this.WND);
                h.Owner = parentWNDHandle;
                BringWindowToTop(parentWNDHandle);
            }

            this.WND.ShowDialog();


            return this.Selection;
        }

        /// <summary>
        /// Records the newly added item as the only field of a fresh structure with the same name,
        /// removing any earlier entry of that name first. Picking "b" after "a" in structure "Mode"
        /// leaves a single "Mode" holding "b".
        /// </summary>
        private void CBX_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            var cbx = (sender as ComboBox);
            IField item = (e.AddedItems[0] as ComboBoxItem).Tag as CField;
            IStructure s = cbx.Tag as CStructure;

            if (this.Selection.ParameterList.StructureCollection.getItemByName(s.Name) != null)
            {
                this.Selection.ParameterList.StructureCollection.RemoveByName(s.Name);
            }

            IStructure selectionobj = new CStructureClass();
            selectionobj.Name = s.Name;

            selectionobj.Add(item);
            this.Selection.ParameterList.StructureCollection.Add(selectionobj);
        }

        private void BTN_OK_CLICK(object sender, RoutedEventArgs e)
        {
            WND.DialogResult = true;
        }

        /// <summary>
        /// Clearing Selection before closing makes Show return null, which tells a cancel apart
        /// from a confirmed choice.
        /// </summary>
        private void BTN_CANCEL_CLICK(object sender, RoutedEventArgs e)
        {
            this.Selection = null;
            WND.DialogResult = false;
        }

        /// <summary>
        /// Enter confirms like OK, keeping whatever the combo boxes currently hold.
        /// </summary>
        private void WND_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                WND.DialogResult = true;
            }
        }

        /// <summary>
        /// DragMove is called only for the left button, since WPF's DragMove requires the left
        /// button to be pressed.
        /// </summary>
        private void WND_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (e.ChangedButton == MouseButton.Left)
                {
                    ((Window)sender).DragMove();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
