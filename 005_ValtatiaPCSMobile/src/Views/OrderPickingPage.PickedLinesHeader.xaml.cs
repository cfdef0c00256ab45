/*
 * Supplies the header row template for the picked-lines list as a data template whose factory
 * builds a one-row, four-column grid of bold, vertically centred labels. The factory reads the
 * "GridHeaderColor" and "LabelBoldStyle" application resources, so both must be present and hold a
 * Color and a Style for the casts to succeed.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Modals;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {

        #region -------------- private members --------------

        /// <summary>
        /// A new template is returned on every read of this property, and each header it produces
        /// is a freshly built grid, so no controls are shared between headers.
        /// </summary>
        private DataTemplate PickedLinesHeaderTemplate
        {
            get
            {
                View LoadPickedLinesHeader()
                {
                    Grid grid = new Grid();
                    grid.BackgroundColor = (Color)Application.Current.Resources["GridHeaderColor"];
                    // Thickness takes left, top, right, bottom: 5 on each side, none on top and 10
                    // below the labels.
                    grid.Padding = new Thickness(5, 0, 5, 10);
                    // "Auto" converts to GridLength.Auto, so the single row is only as tall as its
                    // labels.
                    grid.RowDefinitions.Add(new RowDefinition { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
                    // The four equal star columns split the width evenly: a 410-wide grid less 10
                    // of side padding leaves about 100 per column before column spacing.
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });

                    
                    // Children.Add(view, column, row) places this label in column 0 of row 0; the
                    // next three labels fill columns 1 to 3 in the same row.
                    grid.Children.Add(new Label {
                        Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                        Text = "Item"
                    }, 0, 0);

                    grid.Children.Add(new Label {
                        Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                        Text = "Qtyo"
                    }, 1, 0);


                    grid.Children.Add(new Label {
                        Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                        Text = "Qtyp"
                    }, 2, 0);

                    grid.Children.Add(new Label {
                        Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                        Text = "Wgt"
                    }, 3, 0);

                    return grid;
                }

                // The local function is passed as the template's factory and is only run when a
                // header is created from the template.
                return new DataTemplate(LoadPickedLinesHeader);
            }
        }

        #endregion
    }
}
