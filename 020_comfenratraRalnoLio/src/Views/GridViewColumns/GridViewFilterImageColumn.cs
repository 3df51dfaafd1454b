/*
 * A read-only, fixed-width image column. For columns of type FilterImages it binds each cell to a
 * value converted into an image, adds a tooltip per cell and replaces the standard filter with an
 * ImageFilterControl of toggle buttons. Any other column type gets the layout settings only and is
 * not filterable.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    using System.Windows;
    using System.Windows.Data;
    using System.Windows.Media;
    using Converters;
    using Models;
    using ViewModels;

    public class GridViewFilterImageColumn : Telerik.Windows.Controls.GridViewImageColumn
    {
        protected ColumnDefinition ColumnDefinition;
        private ImageFilterControl filterControl;

        public GridViewFilterImageColumn(ColumnViewModel column)
        {
            ColumnDefinition = column.Model;

            HeaderTextAlignment = TextAlignment.Center;
            Header = ColumnDefinition.Caption;
            Width = column.Width;
            IsReadOnly = true;
            IsResizable = false;

            ImageStretch = Stretch.UniformToFill;
            ImageWidth = 16;
            TextAlignment = TextAlignment.Center;

            IsFilterable = ColumnDefinition.Type == ColumnType.FilterImages;
            // Columns that are not FilterImages stop here with no binding and no custom filter
            // control.
            if (ColumnDefinition.Type != ColumnType.FilterImages)
            {
                return;
            }
            DataMemberBinding = new Binding($"[{ColumnDefinition.RowID}]");
            DataMemberBinding.Converter = new FilterImageToImageSourceConverter();
            // The column definition is passed as a one-element array so the converter can map the
            // cell value to that column's images.
            DataMemberBinding.ConverterParameter = new[] {ColumnDefinition};
            filterControl = new ImageFilterControl(ColumnDefinition);

            // Fix column width
            if (column.Width == 100 && filterControl.Width > 0)
            {
                column.Width = filterControl.Width + 4;
            }

            FilteringControl = filterControl;
        }

        public override FrameworkElement CreateCellElement(Telerik.Windows.Controls.GridView.GridViewCell cell, object dataItem)
        {
            FrameworkElement retVal = base.CreateCellElement(cell, dataItem);
            var img = retVal as System.Windows.Controls.Image;
            if (img != null && DataMemberBinding != null)
            {
                // The tooltip reuses the cell's own binding path but goes through a separate
                // converter, so image and tooltip come from the same value.
                Binding tooltipBinding = new Binding(DataMemberBinding.Path.Path);
                tooltipBinding.Converter = new FilterImageToTooltipConverter();
                tooltipBinding.ConverterParameter = new[] {ColumnDefinition};
                img.SetBinding(FrameworkElement.ToolTipProperty, tooltipBinding);
            }
            return retVal;
        }

        public override FrameworkElement CreateFieldFilterEditor()
        {
            // Prepare hands over the column's filter descriptor before the editor is shown,
            // because toggling buttons changes nothing until a descriptor is set.
            if (filterControl != null)
            {
                filterControl.Prepare(this);
                return filterControl;
            }
            return base.CreateFieldFilterEditor();
        }
    }
}
