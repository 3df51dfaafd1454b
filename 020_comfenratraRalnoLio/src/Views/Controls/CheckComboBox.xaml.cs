/*
 * A multi-select drop-down built on an inner ComboBox whose items are CheckableObject entries,
 * with the box text showing the checked items' Text values joined by ", ". SetData replaces all
 * items, sorted by Text, then calls Reset to uncheck everything and clear the text. The text is
 * rebuilt by UpdateText whenever a checkbox handler runs and again when the drop-down closes. The
 * handlers also raise CheckedChanged, and opening the drop-down is passed on through
 * DropDownOpened.
 */
namespace com.fenratra.RalnoLio.Views.Controls
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;

    public partial class CheckComboBox : UserControl
    {
        private readonly string ItemsTextSeparator = ", ";
        private ObservableCollection<CheckableObject> ItemsData;

        public CheckComboBox()
        {
            InitializeComponent();
            ItemsData = new ObservableCollection<CheckableObject>();
            ComboBox.ItemsSource = ItemsData;
            ComboBox.DropDownOpened += ComboBox_DropDownOpened;
            ComboBox.DropDownClosed += ComboBox_DropDownClosed;
            ComboBox.StaysOpenOnEdit = true;
        }

        private void ComboBox_DropDownClosed(object sender, EventArgs e)
        {
            UpdateText();
        }

        public event EventHandler DropDownOpened;
        private void ComboBox_DropDownOpened(object sender, EventArgs e)
        {
            DropDownOpened?.Invoke(sender, e);
        }

        public void SetData(IEnumerable<CheckableObject> dataSource)
        {
            ItemsData.Clear();
            // Items appear in Text order using the default string comparer, and the incoming order
            // is dropped.
            foreach (var item in dataSource.OrderBy(i => i.Text))
            {
                ItemsData.Add(item);
            }
            // Items passed in already checked are unchecked here, so a fresh data set always
            // starts with nothing selected.
            Reset();
        }

        /// <summary>
        /// This is a deferred query, so each enumeration reflects the current check state rather
        /// than a snapshot.
        /// </summary>
        public IEnumerable<CheckableObject> CheckedItems => ItemsData?.Where(i => i.IsChecked);

        public void Reset()
        {
            ComboBox.Text = String.Empty;
            if (ItemsData != null)
            {
                foreach (var item in ItemsData)
                {
                    item.IsChecked = false;
                }
            }
        }

        private void UpdateText()
        {
            if (CheckedItems != null)
            {
                // With "Alpha" and "Gamma" checked the text becomes "Alpha, Gamma", and with
                // nothing checked Join returns an empty string.
                ComboBox.Text = string.Join(ItemsTextSeparator, CheckedItems.Select(i => i.Text));
            }
            else
            {
                ComboBox.Text = string.Empty;
            }
        }
        public event EventHandler CheckedChanged;
        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            UpdateText();
            // The sender passed on is the checkbox that changed, not this control.
            CheckedChanged?.Invoke(sender, e);
        }
        private void CheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            UpdateText();
            CheckedChanged?.Invoke(sender, e);
        }
    }
}
