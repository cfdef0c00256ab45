using System;
using System.Globalization;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile
{
    /// <summary>
    /// Turns a Boolean round (key "notConvert"): binds IsEnabled / IsVisible to the opposite of a
    /// page model flag. A value that is not a Boolean counts as false.
    /// </summary>
    public class NotConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(value is bool && (bool)value);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(value is bool && (bool)value);
        }
    }
}
