/*
 * Turns a stored pixel width into a RadGridView column length. A positive double becomes a fixed
 * pixel length, with the width also used as the desired and display size. Zero, negatives, NaN and
 * non-doubles fall back to SizeToHeader.
 */
using System;
using System.Windows.Data;
using Telerik.Windows.Controls;

namespace com.fenratra.RalnoLio.Converters
{
    class ColumnWidthConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is double width && width > 0)
                return new GridViewLength(width, GridViewLengthUnitType.Pixel, width, width);
            return GridViewLength.SizeToHeader;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is GridViewLength length)
                return length.Value;
            return null;
        }
    }
}
