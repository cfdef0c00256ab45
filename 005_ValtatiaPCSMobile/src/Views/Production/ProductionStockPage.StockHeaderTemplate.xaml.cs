namespace Valtatia.PCS.Mobile.Views.Production
{
    using Valtatia.PCS.Mobile.Interfaces;

    using FreshMvvm;

    using System;
    using global::Xamarin.Forms;
    using global::Xamarin.Forms.Xaml;

    /// <summary>
    /// ProductionStockPage is a class that handle the screen of Production Stock which contains the logics and UI.
    /// </summary>
    public partial class ProductionStockPage : BaseScannerPage
    {
        /// <summary>
        /// Creates the header row of the stock list: seven equal columns with bold, vertically centred titles.
        /// </summary>
        private DataTemplate CreateStockHeaderTemplate()
        {
            // The factory runs each time the list builds a header, so every header gets its own
            // Grid and Labels; views cannot be shared between rows.
            return new DataTemplate(() =>
            {
                var headerGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                };

                // A missing or non-Color resource leaves the default background rather than
                // throwing.
                if (this.GetResource("GridHeaderColor") is Color headerColor)
                {
                    headerGrid.BackgroundColor = headerColor;
                }

                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

                string[] titles = { "Type", "Code", "Prod", "Stock", "O.Qty", "Max", "Produce" };

                // Column count follows the titles array, so adding a title adds an equal-width
                // column; each star column gets 1/7 of the width.
                for (int column = 0; column < titles.Length; column++)
                {
                    headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                }

                // If the style is missing or not a Style, the labels get a null style and fall
                // back to default text appearance.
                var labelStyle = this.GetResource("LabelMediumBoldStyle") as Style;

                for (int column = 0; column < titles.Length; column++)
                {
                    var titleLabel = new Label
                    {
                        Text = titles[column],
                        Style = labelStyle,
                        VerticalTextAlignment = TextAlignment.Center,
                    };
                    Grid.SetColumn(titleLabel, column);
                    headerGrid.Children.Add(titleLabel);
                }

                return headerGrid;
            });
        }

        /// <summary>
        /// Looks up a resource on the page first and then on the application.
        /// </summary>
        private object GetResource(string key)
        {
            // Page resources win over application resources with the same key.
            if (this.Resources != null && this.Resources.TryGetValue(key, out object value))
            {
                return value;
            }

            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
            {
                return value;
            }

            // Callers treat null as "not found" and skip the styling.
            return null;
        }
    }
}
