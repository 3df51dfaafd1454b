/*
 * Maps a bool to Visible or Hidden rather than Collapsed, so a hidden element keeps its layout
 * space. Any non-bool input, null included, counts as false. ConvertBack returns true only for
 * Visible, so Hidden and Collapsed both read back as false.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace com.fenratra.RalnoLio.Converters
{
    public class BooleanToVisibilityHiddenConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool flag;
            if (value is bool)
            {
                flag = (bool)value;
            }
            else
            {
                flag = false;
            }
            return flag ? Visibility.Visible : Visibility.Hidden;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is Visibility visibility)
            {
                return visibility == Visibility.Visible;
            }

            return false;
        }
    }
}
