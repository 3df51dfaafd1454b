/*
 * Builds the grid's columns and settings from a ListViewModel each time the data context changes,
 * and keeps the view model's SelectedItem in step with the grid's highlighted row. When the view
 * unloads, the columns' widths, display order and frozen count are copied back to the view model.
 * Context menu items get this view as their command owner. Before the menu opens, their conditions
 * are applied to the marked items, and an executed command runs on the same marked items: the view
 * model's SelectedItems when there are any, else the grid's highlighted rows.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using com.fenratra.RalnoLio.Converters;
using com.fenratra.RalnoLio.Interfaces;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.ViewModels;
using com.fenratra.RalnoLio.Views.GridViewColumns;

namespace com.fenratra.RalnoLio.Views
{
    /// <summary>
    /// The result list of a tab: one column per visible column definition (by its ColumnType), the grid's
    /// settings from the options, and the context menu, whose commands run on the marked items (the checked
    /// ones, else the highlighted rows).
    /// </summary>
    public partial class ResultListView : IContextMenuOwner
    {
        /// <summary>
        /// Null until a ListViewModel arrives; each use below checks for null.
        /// </summary>
        private ListViewModel viewModel;

        public ResultListView()
        {
            InitializeComponent();
            // A data context that is not a ListViewModel sets null, which leaves the grid without
            // columns.
            DataContextChanged += (sender, e) => SetViewModel(e.NewValue as ListViewModel);
            Unloaded += (sender, e) => KeepColumnLayout();
            Grid.SelectionChanged += (sender, e) =>
            {
                if (viewModel != null)
                {
                    viewModel.SelectedItem = Grid.SelectedItem as ItemViewModel;
                }
            };
        }

        /// <summary>
        /// Exposes OnCommandExecuted through IContextMenuOwner.
        /// </summary>
        public ExecutedRoutedEventHandler ExecutedRoutedEventHandler => OnCommandExecuted;

        public void RefreshData()
        {
            Grid.Items.Refresh();
        }

        private void SetViewModel(ListViewModel listViewModel)
        {
            viewModel = listViewModel;
            // Columns are cleared before the null check, so the previous view model's columns
            // never remain.
            Grid.Columns.Clear();
            if (viewModel == null)
            {
                return;
            }

            // With auto generation off, only the column definitions of the view model appear.
            Grid.AutoGenerateColumns = false;
            Grid.SelectionMode = SelectionMode.Extended;
            Grid.RowHeight = viewModel.RowHeight;
            Grid.AlternationCount = viewModel.AlternationCount;
            Grid.AlternateRowBackground = viewModel.AlternateRowBackground;
            Grid.CanUserFreezeColumns = viewModel.CanUserFreezeColumns;
            Grid.FrozenColumnCount = viewModel.FrozenColumnCount;
            Grid.FrozenColumnsSplitterVisibility = viewModel.FrozenColumnsSplitterVisibility;
            // Columns are added in the view model's order; KeepColumnLayout pairs grid column i
            // with viewModel.Columns[i] by this position.
            foreach (var column in viewModel.Columns)
            {
                Grid.Columns.Add(CreateColumn(column));
            }

            if (viewModel.ContextMenu != null)
            {
                foreach (var menuItem in viewModel.ContextMenu)
                {
                    menuItem.SetCommandOwner(this, CommandBindings);
                }
            }
        }

        /// <summary>
        /// Chooses the column class by the column's type. Checkbox gets a bool column whose binding
        /// goes through BooleanToCheckBoxValueConverter, and any other type a plain
        /// GridViewFenratraColumn.
        /// </summary>
        private static Telerik.Windows.Controls.GridViewColumn CreateColumn(ColumnViewModel column)
        {
            switch (column.Model.Type)
            {
                case ColumnType.Decimal:
                    return new GridViewDecimalColumn(column);
                case ColumnType.FilterImages:
                    return new GridViewFilterImageColumn(column);
                case ColumnType.CheckTextImage:
                    return new GridViewTextImageColumn(column, true);
                case ColumnType.CheckText:
                    return new GridViewTextImageColumn(column, false);
                case ColumnType.Checkbox:
                    var checkColumn = new GridViewFenratraColumn(column) { DataType = typeof(bool) };
                    checkColumn.DataMemberBinding.Converter = new BooleanToCheckBoxValueConverter();
                    return checkColumn;
                default:
                    return new GridViewFenratraColumn(column);
            }
        }

        // The user profile keeps the widths and the order that the user gave the columns
        private void KeepColumnLayout()
        {
            if (viewModel == null)
            {
                return;
            }
            viewModel.FrozenColumnCount = Grid.FrozenColumnCount;
            // The loop stops at the shorter list, so unequal counts never index out of range.
            for (int i = 0; i < Grid.Columns.Count && i < viewModel.Columns.Count; i++)
            {
                // A column not yet measured keeps its stored width: ActualWidth 0 keeps a saved
                // 120, while a column shown at 85.5 stores 85.5.
                viewModel.Columns[i].Width = Grid.Columns[i].ActualWidth > 0 ? Grid.Columns[i].ActualWidth : viewModel.Columns[i].Width;
                viewModel.Columns[i].Index = Grid.Columns[i].DisplayIndex;
            }
        }

        private IEnumerable<ItemViewModel> MarkedItems()
        {
            // Checked items win: with two checked and five highlighted, commands get the two; with
            // none checked, they get the five.
            var selected = viewModel?.SelectedItems.ToList() ?? new List<ItemViewModel>();
            return selected.Any() ? selected : Grid.SelectedItems.OfType<ItemViewModel>().ToList();
        }

        private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Marking the event handled keeps the menu from opening when there is no view model or
            // no menu.
            if (viewModel?.ContextMenu == null)
            {
                e.Handled = true;
                return;
            }
            var items = MarkedItems();
            foreach (var menuItem in viewModel.ContextMenu)
            {
                // Conditions are set here, before the menu shows, so each item reflects the items
                // marked at this moment.
                menuItem.ApplyConditions(items);
            }
        }

        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            (e.Command as ContextMenuCommand)?.Execute(MarkedItems());
        }
    }
}
