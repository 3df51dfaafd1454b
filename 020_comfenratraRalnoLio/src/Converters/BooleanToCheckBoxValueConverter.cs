/*
 * Turns a text flag into a checkbox bool. Convert accepts "true"/"false" in any letter case
 * through bool.TryParse, then treats exactly "1" as true. ConvertBack writes "1" or "0", and
 * writes the text "Null" for any non-bool value.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace com.fenratra.RalnoLio.Converters
{
    public class BooleanToCheckBoxValueConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) 
        {
            if (value is string fstring)
            {
                bool result;
                if (bool.TryParse(fstring, out result))
                    return result;
                else
                    return fstring == "1";
            }
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) 
        {
            if (value is bool bValue)
            {
                if (bValue == false) return "0"; else return "1";
            }
            return "Null";
        }
    }
}
