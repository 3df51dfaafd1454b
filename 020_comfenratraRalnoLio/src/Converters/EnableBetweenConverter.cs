/*
 * Shows the second-value input only for range operations. Between and NotBetween give Visible, and
 * every other operation gives Collapsed. The value must be a boxed SearchOperationType, because
 * the direct cast fails on anything else. ConvertBack passes the value through unchanged.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using com.fenratra.RalnoLio.Models;

namespace com.fenratra.RalnoLio.Converters
{
    public class EnableBetweenConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var operation = (SearchOperationType)value;

            if (operation == SearchOperationType.Between)
                return Visibility.Visible;

            if (operation == SearchOperationType.NotBetween)
                return Visibility.Visible;

            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
        CultureInfo culture)
        {
            return value;
        }
    }
}
