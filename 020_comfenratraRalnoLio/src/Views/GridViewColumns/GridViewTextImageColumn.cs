/*
 * A text column whose cells combine the bound text, a checkbox tied to the row's IsSelected, and
 * an optional image chosen from the row's ModelFullName via a file-extension-to-path map.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using Converters;
    using Telerik.Windows.Controls.GridView;
    using ViewModels;

    public class GridViewTextImageColumn : GridViewFenratraColumn
    {
        private Dictionary<string, string> fileExtensionImages;
        private readonly bool hasImage;

        public GridViewTextImageColumn(ColumnViewModel column, bool hasImage)
            : base(column)
        {
            fileExtensionImages = column.Model.FileExtensionImagePaths;
            this.hasImage = hasImage;
        }

        public override FrameworkElement CreateCellElement(GridViewCell cell, object dataItem)
        {
            var control = new TextWithImageCellControl();
            control.DataContext = cell.DataContext;
            // The text reuses the base column's indexer binding, resolved against the cell's data
            // context set just above.
            control.CellText.SetBinding(TextBlock.TextProperty, DataMemberBinding);
            control.CellCheckBox.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, "IsSelected");

            if (hasImage)
            {
                // The image source comes from the row's ModelFullName, converted through the
                // extension-to-image-path dictionary taken from the column definition.
                Binding imageBinding = new Binding("ModelFullName");
                imageBinding.Converter = new FileExtensionToImageSourceConverter(fileExtensionImages);
                control.CellImage.SetBinding(Image.SourceProperty, imageBinding);
            }
            else
            {
                // Collapsed rather than hidden, so a column without images reserves no space for
                // one.
                control.CellImage.Visibility = Visibility.Collapsed;
            }
            return control;
        }
    }
}
