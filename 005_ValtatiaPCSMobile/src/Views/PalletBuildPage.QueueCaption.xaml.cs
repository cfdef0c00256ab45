/*
 * Supplies the header row shown above the pallet queue: a grid of four equal columns headed
 * Serial, Code, Date and Weight, with the header colour and bold label style taken from
 * application resources.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        /// <summary>
        /// The getter builds a new Grid on every read, so each access returns a separate view
        /// instance rather than a shared one.
        /// </summary>
        protected override View QueueCaption
        {
            get
            {
                // Padding is 5 left and right, 0 top and 10 bottom. The four star columns split
                // the remaining width evenly: a 400-wide grid leaves 390, or 97.5 per column. The
                // single Auto row takes the height of the tallest label.
                return new Grid()
                {
                    BackgroundColor = (Color)Application.Current.Resources["GridHeaderColor"],
                    Padding = new Thickness(5, 0, 5, 10),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) },
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                        new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                    },
                    Children =
                    {
                        new Label
                        {
                            // Each label's column index, 0 to 3, fixes its left-to-right position
                            // among the four star columns.
                            Text = "Serial",
                            Style = ((Style) Application.Current.Resources["LabelBoldStyle"]),
                            VerticalTextAlignment = TextAlignment.Center
                        }.Column(0),
                        new Label
                        {
                            Text = "Code",
                            Style = ((Style) Application.Current.Resources["LabelBoldStyle"]),
                            VerticalTextAlignment = TextAlignment.Center
                        }.Column(1),
                        new Label
                        {
                            Text = "Date",
                            Style = ((Style) Application.Current.Resources["LabelBoldStyle"]),
                            VerticalTextAlignment = TextAlignment.Center
                        }.Column(2),
                        new Label
                        {
                            Text = "Weight",
                            Style = ((Style) Application.Current.Resources["LabelBoldStyle"]),
                            VerticalTextAlignment = TextAlignment.Center
                        }.Column(3),
                    }
                };
            }
        }
    }
}
