/*
 * Supplies a WPF cell style by asking the row item for it, using the column index and highlight
 * condition fixed at construction.
 */
using System.Windows;
using System.Windows.Controls;

namespace com.fenratra.BelteDor.TreeListView
{
    public class CellHighlightStyleSelector : StyleSelector
    {
        private readonly int index;

        private readonly CellHighlightStyleCondition description;

        public CellHighlightStyleSelector(int index, CellHighlightStyleCondition description)
        {
            this.index = index;
            this.description = description;
        }

        public override Style SelectStyle(object item, DependencyObject container)
        {
            var rd = item as RowData;
            // Items that are not RowData give null, so no selected style is applied.
            return rd?[this.index, this.description];
        }
    }
}
