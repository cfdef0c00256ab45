/*
 * Turns a list item into a row background that alternates with the item's position among the list
 * view's displayed items.
 */
using Syncfusion.ListView.XForms;
using System;
using System.Globalization;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile
{
    public class IndexToColorConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The parameter must be the SfListView, or this throws. Indexes 0, 2 and 4 give
            // transparent rows, and indexes 1 and 3 give GridAltRowColor. A missing item has index
            // -1, and -1 % 2 is -1, so it gets the alternate color.
            if ((parameter as SfListView).DataSource.DisplayItems.IndexOf(value) % 2 == 0)
                return Color.Transparent;
            else
                return Application.Current.Resources["GridAltRowColor"];

        }
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();        
        }


    }
}
