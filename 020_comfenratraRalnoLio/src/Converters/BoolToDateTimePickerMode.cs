/*
 * Maps between the Telerik picker InputMode and a bool. Convert gives true only for TimePicker.
 * ConvertBack turns true into TimePicker and false into DatePicker. Any other input gives
 * UnsetValue, so the binding falls back to the target's default.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using Telerik.Windows.Controls;

namespace com.fenratra.RalnoLio.Converters
{
    public class BoolToDateTimePickerMode : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is InputMode inputMode)
            {
                return inputMode == InputMode.TimePicker;
            }

            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is bool bv)
            {
                return bv ? InputMode.TimePicker : InputMode.DatePicker;
            }

            return DependencyProperty.UnsetValue;
        }
    }
}
