/*
 * Builds and shows a modal WPF dialog in code that lets the user move named fields between an
 * available list and an ordered selected list, with one pair of lists per structure in the input
 * document's parameter list. Show reads the input, creates every control, registers each ListBox
 * in ListBoxes as an available/selected pair identified by its Uid, and then blocks on ShowDialog.
 * The button handlers find their pair from the structure name stored in the button's Tag. They
 * move ListBoxItems and set the carried IField's Value to "True" or "False". On OK or Enter,
 * GetOutput walks the pairs and builds a new document, which Show returns; cancelling or closing
 * leaves Output as it was, null on a fresh instance.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// Holds the window and list state shared between Show and the event handlers it wires up, so
    /// each handler works on these fields rather than on parameters.
    /// </summary>
    public class FenraTraSelectionListBox
    {
        /// <summary>
        /// Win32 call that Show uses to raise the native parent window when a parent handle is
        /// given.
        /// </summary>
        [DllImport("User32.dll")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        //Properties
        private CommonWND WND { get; set; }
        /// <summary>
        /// Every ListBox in creation order: for structure k the available list is at 2k and the
        /// selected list at 2k+1, which GetOutput relies on when it steps by two. Uids are
        /// name_False and name_True, and List.Find returns the first match, so two structures with
        /// the same name would make both sets of buttons act on the first pair.
        /// </summary>
        List<ListBox> ListBoxes { get; set; } = new List<ListBox>();
        /// <summary>
        /// Supplies the header and button texts by key; Show loads its XML configuration files
        /// before requesting any of them.
        /// </summary>
        IXPlmUtilities Utilities { get; set; } = new CXPlmUtilitiesClass();
        /// <summary>
        /// Result document, assigned only in GetOutput, so cancelling or closing the window does
        /// not change it.
        /// </summary>
        IXPlmDocument Output { get; set; }
        /// <summary>
        /// When true, GetOutput also writes the fields left in the available lists, after the
        /// selected ones.
        /// </summary>
        bool WriteLeft { get; set; }

        public FenraTraSelectionListBox() { }
        static FenraTraSelectionListBox() { new Dialog(); }

        /// <summary>
        /// Builds the dialog from pInput, runs it modally and returns the document built on OK or
        /// Enter. It returns null at once when pInput or its ParameterList is null. parentWNDHandle
        /// defaults to IntPtr.Zero, meaning no native owner.
        /// </summary>
        public IXPlmDocument Show(IXPlmDocument pInput, IntPtr parentWNDHandle = new IntPtr())
        {
            if (pInput?.ParameterList == null)
                return null;

            Utilities.ReadXmlConfigurationFiles();
            string sEntry = pInput.ParameterList.FieldCollection.getItemByName2("WriteInput");
            // The check is case-insensitive: "TRUE" or "True" enable WriteLeft, and any other text
            // leaves it false.
            if (string.Equals(sEntry.ToLower(), "true")) { WriteLeft = true; }

            // MaxHeight caps the window at 400, so with several structures the ScrollViewer in row
            // 1 scrolls instead of the window growing.
            WND = new CommonWND
            {
                Title = pInput.ParameterList.FieldCollection.getItemByName2("WindowTitle"),
                MaxHeight = 400.0d,
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            };
            // An Enter that reaches the window confirms like OK, and a left-button press drags the
            // window.
            WND.KeyDown += WND_KeyDown;
            WND.MouseDown += WND_MouseDown;
            // Styles and brushes are looked up in the window's resources; TryFindResource gives
            // null for a missing key, which leaves the control on its default style.
            Style borderStyle = WND.TryFindResource("FENRATRA_WND_Border") as Style;
            Brush STRONGBRUSCH = WND.TryFindResource("FENRATRA_STRONGBRUSCH") as Brush;
            Style FenraTraButton_BLUE = WND.TryFindResource("FenraTraButton_BLUE") as Style;
            Style FenraTraButton_WHITE = WND.TryFindResource("FenraTraButton_WHITE") as Style;
            Style FenraTraButton_DoubleArrowLeft = WND.TryFindResource("FenraTraButton_DoubleArrowLeft") as Style;
            Style FenraTraButton_DoubleArrowRight = WND.TryFindResource("FenraTraButton_DoubleArrowRight") as Style;
            Style FenraTraButton_ArrowRight = WND.TryFindResource("FenraTraButton_ArrowRight") as Style;
            Style FenraTraButton_ArrowLeft = WND.TryFindResource("FenraTraButton_ArrowLeft") as Style;
            Style FenraTraButton_ArrowUp = WND.TryFindResource("FenraTraButton_ArrowUp") as Style;
            Style FenraTraButton_ArrowDown = WND.TryFindResource("FenraTraButton_ArrowDown") as Style;
            Style FenraTraButton_ArrowLast = WND.TryFindResource("FenraTraButton_ArrowLast") as Style;
            Style FenraTraButton_ArrowFirst = WND.TryFindResource("FenraTraButton_ArrowFirst") as Style;

            Border bo = new Border { Style = borderStyle, BorderThickness = new Thickness(1.0d) };
            WND.Content = bo;

            Grid DefaultGrid = new Grid();
            bo.Child = DefaultGrid;
            // Outer rows: 0 title bar, 1 scrolling list area taking the remaining height, 2
            // separator, 3 OK/Cancel bar.
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            FenraTraTitleBar titlebar = new FenraTraTitleBar
            {
                Title = pInput.ParameterList.FieldCollection.getItemByName2("WindowTitle"),
                Visibility = Visibility.Visible
            };
            // Only the close button stays active, and it cancels like the Cancel button.
            titlebar.WindowMinButton.IsEnabled = false;
            titlebar.WindowMinButton.Visibility = Visibility.Collapsed;
            titlebar.WindowCloseButton.IsEnabled = true;
            titlebar.WindowCloseButton.Visibility = Visibility.Visible;
            titlebar.WindowCloseButton.Click += BtnCancel_Click;
            titlebar.WindowMaxButton.IsEnabled = false;
            titlebar.WindowMaxButton.Visibility = Visibility.Collapsed;
            titlebar.SetValue(System.Windows.Controls.Grid.RowProperty, 0);
            DefaultGrid.Children.Add(titlebar);

            ScrollViewer sv = new ScrollViewer
            {
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                Padding = new Thickness(15.0d, 0.0d, 15.0d, 0.0d)
            };
            sv.SetValue(System.Windows.Controls.Grid.RowProperty, 1);
            DefaultGrid.Children.Add(sv);

            // Three equal columns: the available list, the move buttons, and the selected list
            // with its ordering buttons.
            Grid listsGrid = new Grid();
            listsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            listsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            listsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            sv.Content = listsGrid;

            // i counts structures; structure i uses rows i*3 (optional title), i*3+1 (headers) and
            // i*3+2 (lists and buttons), so the second structure (i = 1) uses rows 3, 4 and 5.
            int i = 0;
            foreach (IStructure istructure in pInput.ParameterList.StructureCollection)
            {
                string name = istructure.Name;
                IFieldCollection attributes = istructure.Attributes;
                // Three rows are added for every structure, even one without a title, which keeps
                // the i*3 row arithmetic valid.
                listsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
                listsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
                listsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
                // A missing or blank Title attribute adds no TextBlock, and its row stays empty.
                string title = attributes?.getItemByName2("Title");
                if (!string.IsNullOrWhiteSpace(title))
                {
                    TextBlock tb = new TextBlock
                    {
                        Text = title,
                        Foreground = STRONGBRUSCH,
                        FontWeight = FontWeights.Bold,
                        Margin = new Thickness(0.0d, 10.0d, 0.0d, -10.0d)
                    };
                    tb.SetValue(Grid.RowProperty, i * 3);
                    tb.SetValue(Grid.ColumnProperty, 0);
                    listsGrid.Children.Add(tb);
                }

                TextBlock availableHeader = new TextBlock
                {
                    Text = Utilities.GetMessage("NDL0173"),
                    FontWeight = FontWeights.Bold,
                    Margin = new Thickness(5.0d, 12.5d, 0.0d, 2.5d)
                };
                availableHeader.SetValue(Grid.RowProperty, (i * 3) + 1);
                availableHeader.SetValue(Grid.ColumnProperty, 0);
                listsGrid.Children.Add(availableHeader);

                TextBlock selectedHeader = new TextBlock
                {
                    Text = Utilities.GetMessage("NDL0174"),
                    FontWeight = FontWeights.Bold,
                    Margin = new Thickness(5.0d, 12.5d, 0.0d, 2.5d)
                };
                selectedHeader.SetValue(Grid.RowProperty, (i * 3) + 1);
                selectedHeader.SetValue(Grid.ColumnProperty, 2);
                listsGrid.Children.Add(selectedHeader);

                // The name_False Uid marks this as the structure's available list; the handlers
                // look lists up by this Uid, and GetOutput recovers the name from it.
                ListBox availableList = new ListBox
                {
                    Height = 200.0d,
                    Width = 180.0d,
                    Margin = new Thickness(0.0d, 2.5d, 0.0d, 15.0d),
                    BorderBrush = STRONGBRUSCH,
                    Uid = name + "_" + "False",
                    SelectionMode = SelectionMode.Single
                };
                availableList.SetValue(Grid.RowProperty, (i * 3) + 2);
                availableList.SetValue(Grid.ColumnProperty, 0);
                // Available items are shown sorted ascending by Content, the field name; the
                // selected list has no sort, so its order is the one the user arranges.
                availableList.Items.SortDescriptions.Add(new System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending));
                listsGrid.Children.Add(availableList);
                ListBoxes.Add(availableList);

                // The selected list and its ordering buttons share one bordered box, which sits in
                // the third column beside the available list.
                Border selectedListBorder = new Border
                {
                    BorderThickness = new Thickness(1.0d),
                    BorderBrush = STRONGBRUSCH,
                    Margin = new Thickness(0.0d, 2.5d, 0.0d, 15.0d)
                };
                selectedListBorder.SetValue(Grid.RowProperty, (i * 3) + 2);
                selectedListBorder.SetValue(Grid.ColumnProperty, 2);
                listsGrid.Children.Add(selectedListBorder);

                // Inner columns: ordering buttons on the left, and the auto-width selected list on
                // the right.
                Grid selectedListGrid = new Grid();
                selectedListGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                selectedListGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Auto) });
                selectedListBorder.Child = selectedListGrid;

                StackPanel orderButtons = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    VerticalAlignment = VerticalAlignment.Center
                };
                orderButtons.SetValue(Grid.ColumnProperty, 0);
                selectedListGrid.Children.Add(orderButtons);

                // Each button's Tag carries the structure name, from which the handlers rebuild
                // the Uid of the list they act on.
                Button btnFirst = new Button
                {
                    Style = FenraTraButton_ArrowFirst,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnFirst.Click += BtnFirst_Click;
                orderButtons.Children.Add(btnFirst);

                Button btnUp = new Button
                {
                    Style = FenraTraButton_ArrowUp,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnUp.Click += BtnUp_Click;
                orderButtons.Children.Add(btnUp);

                Button btnDown = new Button
                {
                    Style = FenraTraButton_ArrowDown,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnDown.Click += BtnDown_Click;
                orderButtons.Children.Add(btnDown);

                Button btnLast = new Button
                {
                    Style = FenraTraButton_ArrowLast,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnLast.Click += BtnLast_Click;
                orderButtons.Children.Add(btnLast);

                // 154 wide plus the 28 taken by a 26-wide button with 1-unit margins gives 182,
                // close to the 180-wide available list.
                ListBox selectedList = new ListBox
                {
                    Height = 200.0d,
                    Width = 154.0d,
                    BorderThickness = new Thickness(0.0d),
                    Uid = name + "_" + "True",
                    SelectionMode = SelectionMode.Single
                };
                // Added directly after its available list, keeping the pair order that GetOutput
                // expects.
                ListBoxes.Add(selectedList);
                selectedList.SetValue(Grid.ColumnProperty, 1);
                selectedListGrid.Children.Add(selectedList);

                // Fields whose StringValue is "true" in any case start in the selected list, in
                // input order; all others, including those with a null StringValue, start in the
                // available list.
                foreach (IField item in istructure.FieldCollection)
                {
                    // Tag keeps the IField from the input collection; the move handlers set its
                    // Value, and GetOutput puts it into the result.
                    ListBoxItem lbi = new ListBoxItem
                    {
                        Content = item.Name,
                        Tag = item
                    };
                    if (item.StringValue?.ToLower() == "true")
                    {
                        selectedList.Items.Add(lbi);
                    }
                    else
                    {
                        availableList.Items.Add(lbi);
                    }
                }
                // Refresh re-applies the Content sort to the view after the items were added.
                availableList.Items.Refresh();

                // The middle column holds the four move buttons for this structure, on the same
                // row as the lists.
                StackPanel sp = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    VerticalAlignment = VerticalAlignment.Center,
                    Margin = new Thickness(0.0d, 0.0d, 0.0d, 12.5d)
                };
                sp.SetValue(Grid.RowProperty, (i * 3) + 2);
                sp.SetValue(Grid.ColumnProperty, 1);
                listsGrid.Children.Add(sp);

                Button btnAddAll = new Button
                {
                    Style = FenraTraButton_DoubleArrowRight,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnAddAll.Click += BtnAddAll_Click;
                sp.Children.Add(btnAddAll);

                Button btnAdd = new Button
                {
                    Style = FenraTraButton_ArrowRight,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnAdd.Click += BtnAdd_Click;
                sp.Children.Add(btnAdd);

                Button btnRem = new Button
                {
                    Style = FenraTraButton_ArrowLeft,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnRem.Click += BtnRem_Click;
                sp.Children.Add(btnRem);

                Button btnRemAll = new Button
                {
                    Style = FenraTraButton_DoubleArrowLeft,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnRemAll.Click += BtnRemAll_Click;
                sp.Children.Add(btnRemAll);

                i++;
            }

            Separator separator = new Separator
            {
                BorderThickness = new Thickness(1.0d),
                BorderBrush = STRONGBRUSCH,
                Margin = new Thickness(0.0d),
                Padding = new Thickness(0.0d)
            };
            separator.SetValue(Grid.RowProperty, 2);
            DefaultGrid.Children.Add(separator);

            // The 15 matches the ScrollViewer padding. From two structures on, two 200-high lists
            // plus margins exceed the 400 MaxHeight, so the vertical scrollbar appears, and its
            // width is added so the buttons stay in line with the lists above.
            double rightOffset = 15.0d;
            if (i > 1) { rightOffset = rightOffset + SystemParameters.VerticalScrollBarWidth; }
            DockPanel dp = new DockPanel
            {
                Margin = new Thickness(0.0d, 7.5d, rightOffset, 7.5d),
                FlowDirection = FlowDirection.LeftToRight,
                LastChildFill = true
            };
            dp.SetValue(Grid.RowProperty, 3);
            DefaultGrid.Children.Add(dp);

            // Both buttons dock right; Cancel is added first and so takes the rightmost place.
            Button cancelButton = new Button
            {
                Content = Utilities.GetMessage("NDL0035"),
                Width = 70.0d,
                Style = FenraTraButton_BLUE
            };
            cancelButton.Click += BtnCancel_Click;
            DockPanel.SetDock(cancelButton, Dock.Right);
            dp.Children.Add(cancelButton);

            // With LastChildFill true, OK as the last child fills the remaining space; its fixed
            // Width and right alignment place it just left of Cancel, 10 units apart.
            Button ok = new Button
            {
                Content = Utilities.GetMessage("NDL0012"),
                Width = 70.0d,
                Style = FenraTraButton_BLUE,
                Margin = new Thickness(0.0d, 0.0d, 10.0d, 0.0d),
                HorizontalAlignment = HorizontalAlignment.Right
            };
            ok.Click += BtnOk_Click;
            DockPanel.SetDock(ok, Dock.Right);
            dp.Children.Add(ok);

            // A non-zero handle makes that native window the owner of this WPF window through
            // WindowInteropHelper, then raises the parent window.
            if (parentWNDHandle != default(IntPtr))
            {
                WindowInteropHelper helper = new WindowInteropHelper(WND) { Owner = parentWNDHandle };
                BringWindowToTop(parentWNDHandle);
            }

            // Blocks until a handler sets DialogResult; Output is non-null here only if GetOutput
            // ran during this or an earlier Show.
            WND.ShowDialog();
            return Output;
        }

        #region Ereignisbehandlung
        /// <summary>
        /// Moves the highlighted entry of the structure's selected list to the top and keeps it
        /// highlighted; nothing happens when nothing is selected (-1) or the entry is already first
        /// (0).
        /// </summary>
        private void BtnFirst_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                // lb is null when no list has this Uid, and the ?? -1 then makes the check below
                // skip the move.
                ListBox lb = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb?.SelectedIndex ?? -1;
                if (index > 0)
                {
                    ListBoxItem lbi = (ListBoxItem)lb.Items[index];
                    lb.Items.RemoveAt(index);
                    lb.Items.Insert(0, lbi);
                    lb.SelectedIndex = 0;
                }
            }
        }
        /// <summary>
        /// Moves the highlighted entry up one place, so index 3 goes to 2; removing and then
        /// inserting at index - 1 stays in range because index &gt; 0.
        /// </summary>
        private void BtnUp_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb?.SelectedIndex ?? -1;
                if (index > 0)
                {
                    ListBoxItem lbi = (ListBoxItem)lb.Items[index];
                    lb.Items.RemoveAt(index);
                    lb.Items.Insert(index - 1, lbi);
                    lb.SelectedIndex = index - 1;
                }
            }
        }
        /// <summary>
        /// Moves the highlighted entry down one place; the index + 1 &lt; Count check skips the
        /// last entry, so with 4 items index 3 stays put. After RemoveAt, inserting at index + 1 is
        /// at most the new Count, for example index 2 of 4 is reinserted at 3 of 3.
        /// </summary>
        private void BtnDown_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb?.SelectedIndex ?? -1;
                if (index != -1 && (index + 1) < lb.Items.Count)
                {
                    ListBoxItem lbi = (ListBoxItem)lb.Items[index];
                    lb.Items.RemoveAt(index);
                    lb.Items.Insert(index + 1, lbi);
                    lb.SelectedIndex = index + 1;
                }
            }
        }
        /// <summary>
        /// Moves the highlighted entry to the end; unlike BtnDown it also runs for the last entry,
        /// where it removes and re-appends the same item.
        /// </summary>
        private void BtnLast_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb?.SelectedIndex ?? -1;
                if (index >= 0)
                {
                    ListBoxItem lbi = (ListBoxItem)lb.Items[index];
                    lb.Items.RemoveAt(index);
                    lb.Items.Add(lbi);
                    lb.SelectedIndex = lb.Items.Count - 1;
                }
            }
        }
        /// <summary>
        /// Moves every available entry of the structure to the end of the selected list, in the
        /// order the available list enumerates them, marking each field "True".
        /// </summary>
        private void BtnAddAll_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox availableList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox selectedList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                if (availableList?.Items.Count > 0 && selectedList != null)
                {
                    // Items are copied out first because an ItemCollection cannot be changed while
                    // it is being enumerated.
                    List<ListBoxItem> lbs = new List<ListBoxItem>();
                    foreach (ListBoxItem lbi in availableList.Items)
                    {
                        lbs.Add(lbi);
                    }
                    availableList.Items.Clear();
                    foreach (ListBoxItem lbi in lbs)
                    {
                        ((IField)lbi.Tag).Value = "True";
                        selectedList.Items.Add(lbi);
                    }
                }
            }
        }
        /// <summary>
        /// Moves the highlighted available entry to the end of the selected list, marks its field
        /// "True" and highlights it there.
        /// </summary>
        private void BtnAdd_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox availableList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox selectedList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = availableList?.SelectedIndex ?? -1;
                if (index != -1 && selectedList != null)
                {
                    ListBoxItem lbi = (ListBoxItem)availableList.Items[index];
                    ((IField)lbi.Tag).Value = "True";
                    availableList.Items.RemoveAt(index);
                    // Keeps a highlight at the same position, or on the entry before it when the
                    // removed item was last. With 3 items, removing index 2 leaves 2 and selects
                    // 1; removing the only item selects -1, which is nothing.
                    availableList.SelectedIndex = index > availableList.Items.Count - 1 ? index - 1 : index;
                    selectedList.Items.Add(lbi);
                    selectedList.SelectedIndex = selectedList.Items.Count - 1;
                }
            }
        }
        /// <summary>
        /// Does the reverse of BtnAdd: the highlighted selected entry goes back to the available
        /// list, and its field is marked "False".
        /// </summary>
        private void BtnRem_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox availableList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox selectedList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = selectedList?.SelectedIndex ?? -1;
                if (index != -1 && availableList != null)
                {
                    ListBoxItem lbi = (ListBoxItem)selectedList.Items[index];
                    ((IField)lbi.Tag).Value = "False";
                    selectedList.Items.RemoveAt(index);
                    // Applies the same neighbour rule as BtnAdd, here to the selected list.
                    selectedList.SelectedIndex = index > selectedList.Items.Count - 1 ? index - 1 : index;
                    availableList.Items.Add(lbi);
                    availableList.SelectedIndex = availableList.Items.Count - 1;
                    // Refresh re-sorts the available view so the returned item takes its place by
                    // name.
                    availableList.Items.Refresh();
                }
            }
        }
        /// <summary>
        /// Returns every selected entry to the available list and marks each field "False"; Refresh
        /// re-sorts them, and the first entry of the sorted list is then highlighted.
        /// </summary>
        private void BtnRemAll_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox availableList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox selectedList = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                if (selectedList?.Items.Count > 0 && availableList != null)
                {
                    List<ListBoxItem> lbs = new List<ListBoxItem>();
                    foreach (ListBoxItem lbi in selectedList.Items)
                    {
                        lbs.Add(lbi);
                    }
                    selectedList.Items.Clear();
                    foreach (ListBoxItem lbi in lbs)
                    {
                        ((IField)lbi.Tag).Value = "False";
                        availableList.Items.Add(lbi);
                    }
                    availableList.Items.Refresh();
                    availableList.SelectedIndex = 0;
                }
            }
        }
        /// <summary>
        /// Output is built before DialogResult is set, because setting it closes the window and
        /// lets Show return.
        /// </summary>
        private void BtnOk_Click(object sender, RoutedEventArgs e)
        {
            GetOutput();
            WND.DialogResult = true;
        }
        /// <summary>
        /// Closes without touching Output; both the Cancel button and the title bar's close button
        /// use it.
        /// </summary>
        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            WND.DialogResult = false;
        }
        private void WND_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                GetOutput();
                WND.DialogResult = true;
            }
        }
        /// <summary>
        /// Starts a window drag on a left-button press, so the window can be moved by its content.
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
            catch (Exception) { throw; }
        }
        /// <summary>
        /// Builds a new document with one structure per list pair, in creation order, including
        /// pairs with no selected entries. Fields come from the items' Tags: the selected ones
        /// first in the user's order, then the available ones when WriteLeft is set.
        /// </summary>
        private void GetOutput()
        {
            Output = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass()
            };

            // Steps by two over the available/selected pairs, which relies on ListBoxes holding
            // them in that order.
            for (int i = 0; i < ListBoxes.Count; i = i + 2)
            {
                ListBox availableList = ListBoxes[i];
                ListBox selectedList = ListBoxes[i + 1];

                IStructure stu = new CStructureClass
                {
                    Name = availableList.Uid.Substring(0, availableList.Uid.LastIndexOf('_'))
                };
                Output.ParameterList.StructureCollection.Add(stu);
                foreach (ListBoxItem lbi in selectedList.Items)
                {
                    stu.FieldCollection.Add((IField)lbi.Tag);
                }
                if (WriteLeft)
                {
                    foreach (ListBoxItem lbi in availableList.Items)
                    {
                        stu.FieldCollection.Add((IField)lbi.Tag);
                    }
                }
            }
        }
        #endregion
    }
}
