/*
 * Builds in code the row template for the pallet list on the pallet build menu page. Each row is a
 * three-column grid under a thin divider, with labels bound to a pallet's ID, location description
 * and note. Styles are looked up by key, first in the page's own resources and then in the
 * application's.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.Xamarin.HardwareBarcode;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        private DataTemplate CreatePalletItemTemplate()
        {
            // The factory builds a fresh grid and labels for each row it creates, and the bindings
            // resolve against that row's item as binding context.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 5),
                    RowSpacing = 1
                };
                // Row 0 is a fixed strip 2 units high for the divider, and row 1 sizes itself to
                // the labels.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three equal star columns split the row width into thirds.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                var divider = new Label { Style = FindStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                Grid.SetColumnSpan(divider, 3);
                grid.Children.Add(divider);

                var palletIdLabel = new Label();
                palletIdLabel.SetBinding(Label.TextProperty, "PalletID");
                palletIdLabel.Style = FindStyle("ListItemTwoLines");
                Grid.SetRow(palletIdLabel, 1);
                Grid.SetColumn(palletIdLabel, 0);
                grid.Children.Add(palletIdLabel);

                var locationLabel = new Label();
                locationLabel.SetBinding(Label.TextProperty, "PalletLocationDescription");
                locationLabel.Style = FindStyle("ListItemTwoLines");
                Grid.SetRow(locationLabel, 1);
                Grid.SetColumn(locationLabel, 1);
                grid.Children.Add(locationLabel);

                var noteLabel = new Label();
                noteLabel.SetBinding(Label.TextProperty, "PalletNote");
                noteLabel.Style = FindStyle("ListItemTwoLines");
                Grid.SetRow(noteLabel, 1);
                Grid.SetColumn(noteLabel, 2);
                grid.Children.Add(noteLabel);

                return grid;
            });
        }

        /// <summary>
        /// Returns null when neither resource dictionary holds the key or when the value found is
        /// not a Style.
        /// </summary>
        private Style FindStyle(string key)
        {
            object value;
            // Page resources are checked first, so a page-level style overrides an
            // application-wide style with the same key.
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value as Style;
            if (Application.Current != null && Application.Current.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value as Style;
            return null;
        }
    }
}
