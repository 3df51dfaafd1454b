/*
 * A Telerik grid data column configured from a column view model's caption, width, edit flag, row
 * key and filter type.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    using System.Windows;
    using System.Windows.Data;
    using Telerik.Windows.Controls;
    using ViewModels;

    public class GridViewFenratraColumn : GridViewDataColumn
    {
        public GridViewFenratraColumn(ColumnViewModel viewModel)
        {
            HeaderTextAlignment = TextAlignment.Left;
            Header = viewModel.Model.Caption;
            Width = viewModel.Width;
            IsReadOnly = !viewModel.Model.Edit;
            // The indexer path binds to a row keyed by RowID, so a RowID of 3 produces the path
            // "[3]".
            DataMemberBinding = new Binding("[" + viewModel.Model.RowID + "]");
            DataType = typeof(string);
            // The comparison is case-insensitive, and a null FilterType gives false.
            ShowDistinctFilters = viewModel.Model.FilterType?.ToLower() == "distinct";
        }
    }
}
