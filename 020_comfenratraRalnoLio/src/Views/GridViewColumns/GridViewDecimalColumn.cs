/*
 * A standard grid column from a column view model, with its data type set to decimal.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    using ViewModels;

    public class GridViewDecimalColumn : GridViewFenratraColumn
    {
        public GridViewDecimalColumn(ColumnViewModel column)
            : base(column)
        {
            DataType = typeof(decimal);
        }
    }
}
