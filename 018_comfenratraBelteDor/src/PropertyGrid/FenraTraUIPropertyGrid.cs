/*
 * A user control that lists, one line each, the caption and value of every column definition for
 * the row selected in a connected tree list view. SetPropertiesFromColumnDefinitions builds the
 * definitions, hands them to PropertyData and lays out a two-column grid whose value boxes bind by
 * index into PropertyData. ConnectToFenraTraTreeListViewControl keeps PropertyData's source row in
 * step with the view's selection. A header with a hide button sits above the grid but starts
 * collapsed.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using com.fenratra.BelteDor.TreeListView;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.PropertyGrid
{
    /// <summary>
    /// The property grid beside a tree list view: one line per column definition (table Columns) with the
    /// caption and the value of the row selected in the connected tree list view, editable where the column is.
    /// The values are read and written through PropertyData, that is through the selected RowData.
    /// </summary>
    public class FenraTraUIPropertyGrid : UserControl
    {
        private readonly PropertyData data;
        private readonly Grid propertiesGrid = new Grid();
        private FenraTraUITreeListView connectedTLV;

        public FrameworkElement Header { get; }
        public Button BTN_Hide { get; }

        /// <summary>Raised when a value of the shown document was changed in the grid.</summary>
        public event EventHandler ValueChanged;

        public FenraTraUIPropertyGrid()
        {
            // PropertyData gets this control, and the grid below uses it as DataContext, so all
            // value bindings resolve against it.
            data = new PropertyData(this);
            BTN_Hide = new Button { Content = "\u00BB", Width = 24, Style = TryFindResource("FenraTraPropertyGridExpandButton") as Style };
            // The header starts collapsed; it and its button are exposed through Header and
            // BTN_Hide, and no click handler is attached here.
            DockPanel header = new DockPanel { Visibility = Visibility.Collapsed };
            DockPanel.SetDock(BTN_Hide, Dock.Right);
            header.Children.Add(BTN_Hide);
            header.Children.Add(new TextBlock { Text = "Properties", Margin = new Thickness(5, 2, 5, 2), Style = TryFindResource("FenraTraPropertyGridTextBlock") as Style });
            Header = header;

            propertiesGrid.DataContext = data;
            // Column 0 sizes to the longest caption, and column 1 takes the remaining width for
            // the value boxes.
            propertiesGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            propertiesGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

            DockPanel root = new DockPanel();
            DockPanel.SetDock(header, Dock.Top);
            root.Children.Add(header);
            root.Children.Add(new ScrollViewer { Content = propertiesGrid, VerticalScrollBarVisibility = ScrollBarVisibility.Auto });
            Content = root;
        }

        /// <summary>Shows the row selected in the tree list view from now on.</summary>
        public void ConnectToFenraTraTreeListViewControl(FenraTraUITreeListView tlv)
        {
            connectedTLV = tlv;
            // The current selection is shown at once, before any selection change; a null view or
            // a selected item that is not a RowData gives a null source row.
            data.SourceTreeListRow = tlv?.m_TreeListViewControl?.SelectedItem as RowData;
            if (tlv?.m_TreeListViewControl != null)
            {
                tlv.m_TreeListViewControl.SelectionChanged += (sender, e) =>
                {
                    // Handlers of a view connected earlier stay attached, and this check makes
                    // them do nothing once another view is connected.
                    if (connectedTLV == tlv)
                        data.SourceTreeListRow = tlv.m_TreeListViewControl.SelectedItem as RowData;
                };
            }
        }

        /// <summary>Builds the lines from the column definitions: Caption, ToolTip, Subtype, Structurename, Attribut, Edit, ColumnType, GroupName.</summary>
        public void SetPropertiesFromColumnDefinitions(ITable columns)
        {
            List<UIPropertyDefinition> definitions = new List<UIPropertyDefinition>();
            if (columns?.FieldCollectionTable != null)
            {
                foreach (IFieldCollection column in columns.FieldCollectionTable)
                {
                    definitions.Add(new UIPropertyDefinition
                    {
                        Caption = column.getItemByName2("Caption"),
                        Description = column.getItemByName2("ToolTip"),
                        SubType = column.getItemByName2("Subtype"),
                        StructureName = column.getItemByName2("Structurename"),
                        Attribute = column.getItemByName2("Attribut"),
                        Editable = column.getItemByName2("Edit").ToLower() == "true",
                        PropertyType = column.getItemByName2("ColumnType"),
                        GroupName = column.getItemByName2("GroupName")
                    });
                }
            }
            // The definitions are handed over before the boxes are built, so index i in the
            // bindings below names the same definition as grid row i.
            data.UIPropertyDefinitions = definitions;

            // Rebuilding clears the old lines first, so a call with no columns leaves an empty
            // grid.
            propertiesGrid.Children.Clear();
            propertiesGrid.RowDefinitions.Clear();
            for (int i = 0; i < definitions.Count; i++)
            {
                propertiesGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                TextBlock caption = new TextBlock { Text = definitions[i].Caption, ToolTip = string.IsNullOrEmpty(definitions[i].Description) ? null : definitions[i].Description, Margin = new Thickness(5, 2, 10, 2) };
                TextBox value = new TextBox { IsReadOnly = !definitions[i].Editable, Margin = new Thickness(0, 2, 5, 2) };
                // Path "[i]" reads and writes PropertyData's indexer; read-only lines bind one
                // way, and editable ones write back when the box loses focus, not on each
                // keystroke.
                value.SetBinding(TextBox.TextProperty, new Binding("[" + i + "]") { Mode = definitions[i].Editable ? BindingMode.TwoWay : BindingMode.OneWay, UpdateSourceTrigger = UpdateSourceTrigger.LostFocus });
                Grid.SetRow(caption, i);
                Grid.SetRow(value, i);
                Grid.SetColumn(value, 1);
                propertiesGrid.Children.Add(caption);
                propertiesGrid.Children.Add(value);
            }
        }

        public void TriggerValueChangedEvent()
        {
            ValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
