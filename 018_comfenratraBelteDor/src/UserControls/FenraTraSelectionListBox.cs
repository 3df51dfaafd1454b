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
    public class FenraTraSelectionListBox
    {
        [DllImport("User32.dll")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        //Properties
        private CommonWND WND { get; set; }
        List<ListBox> ListBoxes { get; set; } = new List<ListBox>();
        IXPlmUtilities Utilities { get; set; } = new CXPlmUtilitiesClass();
        IXPlmDocument Output { get; set; }
        bool WriteLeft { get; set; }

        public FenraTraSelectionListBox() { }
        static FenraTraSelectionListBox() { new Dialog(); }

        public IXPlmDocument Show(IXPlmDocument pInput, IntPtr parentWNDHandle = new IntPtr())
        {
            if (pInput?.ParameterList == null)
                return null;

            Utilities.ReadXmlConfigurationFiles();
            string sEntry = pInput.ParameterList.FieldCollection.getItemByName2("WriteInput");
            if (string.Equals(sEntry.ToLower(), "true")) { WriteLeft = true; }

            WND = new CommonWND
            {
                Title = pInput.ParameterList.FieldCollection.getItemByName2("WindowTitle"),
                MaxHeight = 400.0d,
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            };
            WND.KeyDown += WND_KeyDown;
            WND.MouseDown += WND_MouseDown;
            Style border = WND.TryFindResource("FENRATRA_WND_Border") as Style;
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

            Border bo = new Border { Style = border, BorderThickness = new Thickness(1.0d) };
            WND.Content = bo;

            Grid DefaultGrid = new Grid();
            bo.Child = DefaultGrid;
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            DefaultGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            FenraTraTitleBar titlebar = new FenraTraTitleBar
            {
                Title = pInput.ParameterList.FieldCollection.getItemByName2("WindowTitle"),
                Visibility = Visibility.Visible
            };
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

            Grid Grid = new Grid();
            Grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            Grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            Grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            sv.Content = Grid;

            int i = 0;
            foreach (IStructure istructure in pInput.ParameterList.StructureCollection)
            {
                string name = istructure.Name;
                IFieldCollection attributes = istructure.Attributes;
                Grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
                Grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
                Grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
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
                    Grid.Children.Add(tb);
                }

                TextBlock tb1 = new TextBlock
                {
                    Text = Utilities.GetMessage("NDL0173"),
                    FontWeight = FontWeights.Bold,
                    Margin = new Thickness(5.0d, 12.5d, 0.0d, 2.5d)
                };
                tb1.SetValue(Grid.RowProperty, (i * 3) + 1);
                tb1.SetValue(Grid.ColumnProperty, 0);
                Grid.Children.Add(tb1);

                TextBlock tb2 = new TextBlock
                {
                    Text = Utilities.GetMessage("NDL0174"),
                    FontWeight = FontWeights.Bold,
                    Margin = new Thickness(5.0d, 12.5d, 0.0d, 2.5d)
                };
                tb2.SetValue(Grid.RowProperty, (i * 3) + 1);
                tb2.SetValue(Grid.ColumnProperty, 2);
                Grid.Children.Add(tb2);

                ListBox lb1 = new ListBox
                {
                    Height = 200.0d,
                    Width = 180.0d,
                    Margin = new Thickness(0.0d, 2.5d, 0.0d, 15.0d),
                    BorderBrush = STRONGBRUSCH,
                    Uid = name + "_" + "False",
                    SelectionMode = SelectionMode.Single
                };
                lb1.SetValue(Grid.RowProperty, (i * 3) + 2);
                lb1.SetValue(Grid.ColumnProperty, 0);
                lb1.Items.SortDescriptions.Add(new System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending));
                Grid.Children.Add(lb1);
                ListBoxes.Add(lb1);

                Border border2 = new Border
                {
                    BorderThickness = new Thickness(1.0d),
                    BorderBrush = STRONGBRUSCH,
                    Margin = new Thickness(0.0d, 2.5d, 0.0d, 15.0d)
                };
                border2.SetValue(Grid.RowProperty, (i * 3) + 2);
                border2.SetValue(Grid.ColumnProperty, 2);
                Grid.Children.Add(border2);

                Grid grid1 = new Grid();
                grid1.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                grid1.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Auto) });
                border2.Child = grid1;

                StackPanel sp1 = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    VerticalAlignment = VerticalAlignment.Center
                };
                sp1.SetValue(Grid.ColumnProperty, 0);
                grid1.Children.Add(sp1);

                Button btnFirst = new Button
                {
                    Style = FenraTraButton_ArrowFirst,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnFirst.Click += BtnFirst_Click;
                sp1.Children.Add(btnFirst);

                Button btnUp = new Button
                {
                    Style = FenraTraButton_ArrowUp,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnUp.Click += BtnUp_Click;
                sp1.Children.Add(btnUp);

                Button btnDown = new Button
                {
                    Style = FenraTraButton_ArrowDown,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnDown.Click += BtnDown_Click;
                sp1.Children.Add(btnDown);

                Button btnLast = new Button
                {
                    Style = FenraTraButton_ArrowLast,
                    Width = 26.0d,
                    Height = 26.0d,
                    Margin = new Thickness(1.0d),
                    Tag = name
                };
                btnLast.Click += BtnLast_Click;
                sp1.Children.Add(btnLast);

                ListBox lb2 = new ListBox
                {
                    Height = 200.0d,
                    Width = 154.0d,
                    BorderThickness = new Thickness(0.0d),
                    Uid = name + "_" + "True",
                    SelectionMode = SelectionMode.Single
                };
                ListBoxes.Add(lb2);
                lb2.SetValue(Grid.ColumnProperty, 1);
                grid1.Children.Add(lb2);

                foreach (IField item in istructure.FieldCollection)
                {
                    ListBoxItem lbi = new ListBoxItem
                    {
                        Content = item.Name,
                        Tag = item
                    };
                    if (item.StringValue?.ToLower() == "true")
                    {
                        lb2.Items.Add(lbi);
                    }
                    else
                    {
                        lb1.Items.Add(lbi);
                    }
                }
                lb1.Items.Refresh();

                StackPanel sp = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    VerticalAlignment = VerticalAlignment.Center,
                    Margin = new Thickness(0.0d, 0.0d, 0.0d, 12.5d)
                };
                sp.SetValue(Grid.RowProperty, (i * 3) + 2);
                sp.SetValue(Grid.ColumnProperty, 1);
                Grid.Children.Add(sp);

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

            Button cnl = new Button
            {
                Content = Utilities.GetMessage("NDL0035"),
                Width = 70.0d,
                Style = FenraTraButton_BLUE
            };
            cnl.Click += BtnCancel_Click;
            DockPanel.SetDock(cnl, Dock.Right);
            dp.Children.Add(cnl);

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

            if (parentWNDHandle != default(IntPtr))
            {
                WindowInteropHelper helper = new WindowInteropHelper(WND) { Owner = parentWNDHandle };
                BringWindowToTop(parentWNDHandle);
            }

            WND.ShowDialog();
            return Output;
        }

        #region Ereignisbehandlung
        private void BtnFirst_Click(object sender, RoutedEventArgs e)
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
                    lb.Items.Insert(0, lbi);
                    lb.SelectedIndex = 0;
                }
            }
        }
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
        private void BtnAddAll_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb1 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox lb2 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                if (lb1?.Items.Count > 0 && lb2 != null)
                {
                    List<ListBoxItem> lbs = new List<ListBoxItem>();
                    foreach (ListBoxItem lbi in lb1.Items)
                    {
                        lbs.Add(lbi);
                    }
                    lb1.Items.Clear();
                    foreach (ListBoxItem lbi in lbs)
                    {
                        ((IField)lbi.Tag).Value = "True";
                        lb2.Items.Add(lbi);
                    }
                }
            }
        }
        private void BtnAdd_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb1 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox lb2 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb1?.SelectedIndex ?? -1;
                if (index != -1 && lb2 != null)
                {
                    ListBoxItem lbi = (ListBoxItem)lb1.Items[index];
                    ((IField)lbi.Tag).Value = "True";
                    lb1.Items.RemoveAt(index);
                    lb1.SelectedIndex = index > lb1.Items.Count - 1 ? index - 1 : index;
                    lb2.Items.Add(lbi);
                    lb2.SelectedIndex = lb2.Items.Count - 1;
                }
            }
        }
        private void BtnRem_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb1 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox lb2 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                int index = lb2?.SelectedIndex ?? -1;
                if (index != -1 && lb1 != null)
                {
                    ListBoxItem lbi = (ListBoxItem)lb2.Items[index];
                    ((IField)lbi.Tag).Value = "False";
                    lb2.Items.RemoveAt(index);
                    lb2.SelectedIndex = index > lb2.Items.Count - 1 ? index - 1 : index;
                    lb1.Items.Add(lbi);
                    lb1.SelectedIndex = lb1.Items.Count - 1;
                    lb1.Items.Refresh();
                }
            }
        }
        private void BtnRemAll_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                ListBox lb1 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "False");
                ListBox lb2 = ListBoxes.Find(x => x.Uid == btn.Tag?.ToString() + "_" + "True");
                if (lb2?.Items.Count > 0 && lb1 != null)
                {
                    List<ListBoxItem> lbs = new List<ListBoxItem>();
                    foreach (ListBoxItem lbi in lb2.Items)
                    {
                        lbs.Add(lbi);
                    }
                    lb2.Items.Clear();
                    foreach (ListBoxItem lbi in lbs)
                    {
                        ((IField)lbi.Tag).Value = "False";
                        lb1.Items.Add(lbi);
                    }
                    lb1.Items.Refresh();
                    lb1.SelectedIndex = 0;
                }
            }
        }
        private void BtnOk_Click(object sender, RoutedEventArgs e)
        {
            GetOutput();
            WND.DialogResult = true;
        }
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
        private void GetOutput()
        {
            Output = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass()
            };

            for (int i = 0; i < ListBoxes.Count; i = i + 2)
            {
                ListBox lb1 = ListBoxes[i];
                ListBox lb2 = ListBoxes[i + 1];

                IStructure stu = new CStructureClass
                {
                    Name = lb1.Uid.Substring(0, lb1.Uid.LastIndexOf('_'))
                };
                Output.ParameterList.StructureCollection.Add(stu);
                foreach (ListBoxItem lbi in lb2.Items)
                {
                    stu.FieldCollection.Add((IField)lbi.Tag);
                }
                if (WriteLeft)
                {
                    foreach (ListBoxItem lbi in lb1.Items)
                    {
                        stu.FieldCollection.Add((IField)lbi.Tag);
                    }
                }
            }
        }
        #endregion
    }
}
