/*
 * Value converter that turns a ContentPresenter into a Thickness whose right margin is minus its
 * rendered height plus 5; for example, an ActualHeight of 30 gives a right margin of -25.
 * Conversion works one way only, because ConvertBack throws.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Manager.Pages
{
    public class ContentToMarginConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ContentPresenter control = (ContentPresenter)value;
            double offsetMargin = -1 * control.ActualHeight + 5.0;

            return new Thickness(0.0, 0.0, offsetMargin, 0.0);
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
