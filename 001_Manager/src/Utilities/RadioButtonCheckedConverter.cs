/*
 * Binds a radio button's checked state to a shared value. A button is checked when the bound value
 * equals its ConverterParameter. Checking it writes that parameter back, while unchecking returns
 * Binding.DoNothing, which leaves the source unchanged.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Manager.Utilities
{
    public class RadioButtonCheckedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (value.Equals(parameter));
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!value.Equals(true))
            {
                return Binding.DoNothing;
            }
            else
            {
                return parameter;
            }
        }
    }
}
