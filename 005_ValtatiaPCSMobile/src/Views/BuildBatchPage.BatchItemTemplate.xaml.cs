/*
 * Builds the view used for each batch row: a single-row grid of four equal-width labels, each
 * bound to one property of the row's item.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class BuildBatchPage : BaseScannerPage
    {
        #region CustomView

        private DataTemplate LoadDataTemplate()
        {
            // The lambda runs each time the template is instantiated, so every row gets its own
            // grid and labels instead of sharing views.
            return new DataTemplate(() =>
            {
                // Four star columns split the width evenly. For example, a 400-unit row minus 10
                // units of horizontal padding leaves 97.5 units per column.
                Grid grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1,
                    RowDefinitions =
                    {
                        new RowDefinition { Height = new GridLength(1, GridUnitType.Star) }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) }
                    }
                };

                Label batchIdLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                // Binding paths are plain strings resolved against each row's BindingContext, so
                // they must match the item's property names exactly.
                batchIdLabel.SetBinding(Label.TextProperty, "BatchID");
                // Children.Add takes the column before the row, so this label sits in column 0.
                grid.Children.Add(batchIdLabel, 0, 0);

                Label batchDescriptionLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                batchDescriptionLabel.SetBinding(Label.TextProperty, "BatchDescription");
                grid.Children.Add(batchDescriptionLabel, 1, 0);

                Label batchSpecieLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                batchSpecieLabel.SetBinding(Label.TextProperty, "BatchSpecie");
                grid.Children.Add(batchSpecieLabel, 2, 0);

                Label batchNoLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                batchNoLabel.SetBinding(Label.TextProperty, "BatchNo");
                grid.Children.Add(batchNoLabel, 3, 0);

                return grid;
            });
        }

        #endregion
    }
}
