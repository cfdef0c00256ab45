/*
 * Uses reflection over a type's public properties to build two Xamarin.Forms grids with one
 * equal-width column per property. The header grid holds bold labels showing the property names,
 * and the item grid holds labels bound to the property values. Only String and Decimal properties
 * get a bound item label.
 */
using Syncfusion.ListView.XForms;
using System;
using System.Reflection;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public static class DataListModel
    {
        public static FontAttributes HeaderFontAttribute = FontAttributes.Bold;
        public static FontAttributes ItemFontAttribute = FontAttributes.None;
        public static string DateFormat = "dd/MM/yyyy hh:mm:ss tt";

        public static void GenerateListView<T>(SfListView lvListView, Type tType, System.Collections.ObjectModel.ObservableCollection<T> ocList)
        {
            var grdHeader = new Grid();
            var grdItem = new Grid();

            PropertyInfo[] Props = tType.GetProperties();

            grdHeader.RowDefinitions.Add(new RowDefinition() { Height = GridLength.Auto });
            grdItem.RowDefinitions.Add(new RowDefinition() { Height = GridLength.Auto });

            // The header and item grids gain a column together on each pass, so column index Count
            // - 1 is the same for both and the labels stay aligned by property order.
            foreach (PropertyInfo prop in Props)
            {
                grdHeader.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
                grdHeader.Children.Add(new Label() { Text = prop.Name, FontAttributes = HeaderFontAttribute }, grdHeader.ColumnDefinitions.Count - 1, 0);

                grdItem.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
                Label lblItem;
                // The match is on the type's full name, so a property of any other type, including
                // a nullable decimal, still gets a header column but leaves its item cell empty.
                switch (prop.PropertyType.ToString())
                {
                    case "System.String":
                        lblItem = new Label() { FontAttributes = ItemFontAttribute };
                        lblItem.SetBinding(Label.TextProperty, prop.Name);
                        grdItem.Children.Add(lblItem, grdItem.ColumnDefinitions.Count - 1, 0);
                        break;
                    case "System.Decimal":
                        lblItem = new Label() { FontAttributes = ItemFontAttribute };
                        lblItem.SetBinding(Label.TextProperty, prop.Name);
                        grdItem.Children.Add(lblItem, grdItem.ColumnDefinitions.Count - 1, 0);
                        break;
                }
            }
        }
    }
}
