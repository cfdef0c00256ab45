/*
 * Builds, in code, the header and row views of a two-column batch list: a fixed 100-unit column
 * for the number and a star column for the description. The header takes its style and background
 * from resources, while each row binds its labels to BatchNo and BatchDescription of its binding
 * context. Both grids share padding and column widths so the header lines up over the rows.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Newtonsoft.Json;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {

        #region ItemTemplate
        /// <summary>
        /// Returns a plain Grid typed as object, not a DataTemplate. Its column widths must stay
        /// equal to those in LoadDataTemplate, or the header labels drift away from the row values.
        /// </summary>
        private object LoadHeaderTemplate()
        {
            // LabelBoldStyle and GridHeaderColor come from the page's or the application's
            // resources (FindPageResource), as the popup's other headers take them.
            var noLabel = new Label { Text = "No", Style = (Style)FindPageResource("LabelBoldStyle"), VerticalTextAlignment = TextAlignment.Center };
            Grid.SetColumn(noLabel, 0);
            var descLabel = new Label { Text = "Desc", Style = (Style)FindPageResource("LabelBoldStyle"), VerticalTextAlignment = TextAlignment.Center };
            Grid.SetColumn(descLabel, 1);

            // The padding of 5 left and right matches the row grid, so both texts start at the
            // same horizontal offset.
            return new Grid
            {
                BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                Padding = new Thickness(5, 0, 5, 10),
                RowDefinitions =
                    {
                        new RowDefinition{ Height = GridLength.Auto }
                    },

                ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = 100 },
                        new ColumnDefinition { Width = GridLength.Star },
                    },

                Children =
                    {
                        noLabel,
                        descLabel,
                    }
            };
        }

        /// <summary>
        /// The bindings have no source, so they resolve against the grid's BindingContext, meaning
        /// whatever item the row is given.
        /// </summary>
        private object LoadDataTemplate()
        {
            var batchNoLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
            batchNoLabel.SetBinding(Label.TextProperty, new Binding("BatchNo"));
            Grid.SetRow(batchNoLabel, 0);
            Grid.SetColumn(batchNoLabel, 0);
            var batchDescriptionLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
            batchDescriptionLabel.SetBinding(Label.TextProperty, new Binding("BatchDescription"));
            Grid.SetRow(batchDescriptionLabel, 0);
            Grid.SetColumn(batchDescriptionLabel, 1);

            // Only the 25-unit first row holds labels. The empty Auto row adds zero height but
            // still takes the 1-unit RowSpacing, so a row is 25 + 1 + 10 bottom padding = 36 units
            // tall.
            return new Grid
            {
                Padding = new Thickness(5, 0, 5, 10),
                RowSpacing = 1,

                RowDefinitions =
                    {
                        new RowDefinition { Height = 25 },
                        new RowDefinition { Height = GridLength.Auto },
                    },

                ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = 100 },
                        new ColumnDefinition { Width = GridLength.Star },
                    },

                Children =
                    {
                        batchNoLabel,
                        batchDescriptionLabel,
                    }
            };
        }
        #endregion
    }
}
