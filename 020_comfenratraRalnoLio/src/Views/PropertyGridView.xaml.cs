using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using com.fenratra.RalnoLio.Converters;
using com.fenratra.RalnoLio.ViewModels;

namespace com.fenratra.RalnoLio.Views
{
    /// <summary>
    /// The property grid beside the result list: the selected item's values by column definition; an Image
    /// column shows the thumbnail that the search connector downloads for the file id.
    /// </summary>
    public partial class PropertyGridView
    {
        public PropertyGridView()
        {
            InitializeComponent();
            DataContextChanged += (sender, e) =>
                ((ItemValueConverter)Resources["ItemValue"]).Thumbnails = e.NewValue is PropertyGridViewModel viewModel
                    ? new XplmFileIdToImageSourceConverter(viewModel.SearchInterface)
                    : null;
        }
    }

    /// <summary>The value of an item (values[0]) in a column (values[1], its RowID); with parameter "Image" its thumbnail.</summary>
    public class ItemValueConverter : IMultiValueConverter
    {
        public IValueConverter Thumbnails { get; set; }

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var value = values[0] is ItemViewModel item && values[1] is string rowId ? item[rowId]?.ToString() : string.Empty;
            if ((parameter as string) == "Image")
            {
                return string.IsNullOrEmpty(value) ? null : Thumbnails?.Convert(value, targetType, null, culture);
            }
            return value;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
