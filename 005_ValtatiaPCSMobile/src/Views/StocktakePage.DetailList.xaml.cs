/*
 * Builds the swipe-revealed action view for stocktake list rows out of code-built Xamarin.Forms
 * controls. One root grid holds two overlaid action grids: an edit-and-delete pair shown while the
 * page's binding context reports manual entry, and a single full-width delete shown otherwise
 * through a converter looked up from resources. Each tap recognizer takes its command from the
 * list view's binding context and passes the list view itself as the command parameter.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StocktakePage : BaseScannerPage
    {
        /// <summary>
        /// Neither action grid is given a row or column in the root grid, so both fill the same
        /// cell and only their visibility bindings decide which one appears.
        /// </summary>
        private View CreateSwipeTemplate()
        {
            Grid mainGrid = new Grid();

            //manual entry: edit and delete
            Grid manualEntryGrid = new Grid()
            {
                ColumnDefinitions = new ColumnDefinitionCollection
                {
                    new ColumnDefinition
                    {
                        Width = 80
                    },
                    new ColumnDefinition{
                        Width = 80
                    }
                }
            };
            // The source is spMyPage rather than the row, so this visibility follows the
            // page-level entry mode and is the same for every row.
            manualEntryGrid.SetBinding(IsVisibleProperty, new Binding("BindingContext.IsManualEntry", source: spMyPage));

            //EDIT
            Grid gridEdit = new Grid
            {
                BackgroundColor = Color.FromHex("#009EDA"),
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill
            };
            // With no explicit source this resolves against the row's own binding context, so
            // editing can be hidden per item; the delete cells have no such binding.
            gridEdit.SetBinding(IsVisibleProperty, "AllowEdit");

            var tapEditGestureRecognizer = new TapGestureRecognizer();
            // A row's binding context is its item, so the command is reached through lvItems'
            // context; the "." path on the parameter binding yields lvItems itself.
            tapEditGestureRecognizer.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.EditStocktakeCommand", source: lvItems));
            tapEditGestureRecognizer.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvItems));
            gridEdit.GestureRecognizers.Add(tapEditGestureRecognizer);

            Image imageEdit = new Image
            {
                HeightRequest = 28,
                WidthRequest = 28,
                BackgroundColor = Color.Transparent,
                Source = "Edit128.png",
            };
            Grid.SetColumn(imageEdit, 0);
            Grid.SetRow(imageEdit, 0);

            // The inner grid centres the 28x28 icon while the outer grid fills its 80-unit column
            // with the background colour.
            Grid gridEdit1 = new Grid
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Children =
                {
                    imageEdit
                }
            };
            gridEdit.Children.Add(gridEdit1);


            //DELETE
            Grid gridDelete = new Grid
            {
                BackgroundColor = Color.FromHex("#DC595F"),
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill
            };

            var tapDeleteGestureRecognizer = new TapGestureRecognizer();
            tapDeleteGestureRecognizer.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.DeleteStocktakeCommand", source: lvItems));
            tapDeleteGestureRecognizer.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvItems));
            gridDelete.GestureRecognizers.Add(tapDeleteGestureRecognizer);

            Image imageDelete = new Image
            {
                HeightRequest = 28,
                WidthRequest = 28,
                BackgroundColor = Color.Transparent,
                Source = "Delete.png",
            };
            Grid.SetColumn(imageDelete, 0);
            Grid.SetRow(imageDelete, 0);

            Grid gridDelete1 = new Grid
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Children =
                {
                    imageDelete
                }
            };

            gridDelete.Children.Add(gridDelete1);

            // The column and row arguments put edit in column 0 and delete in column 1 of the two
            // 80-unit columns.
            manualEntryGrid.Children.Add(gridEdit, 0, 0);
            manualEntryGrid.Children.Add(gridDelete, 1, 0);

            //scanned entry: delete only
            object notConvert;
            // Page resources are searched first, then application resources; if neither holds the
            // key, the converter ends up null and the flag is bound without conversion.
            if (!Resources.TryGetValue("notConvert", out notConvert) && Application.Current != null)
            {
                Application.Current.Resources.TryGetValue("notConvert", out notConvert);
            }

            Grid scannedEntryGrid = new Grid()
            {
                ColumnDefinitions = new ColumnDefinitionCollection
                {
                    new ColumnDefinition
                    {
                        // A single star column lets the lone delete button take the whole width.
                        Width = GridLength.Star
                    }
                }
            };
            // Same page-level source and path as the manual-entry grid; with the converter
            // inverting the flag, this grid shows only when the edit-and-delete grid is hidden.
            scannedEntryGrid.SetBinding(IsVisibleProperty, new Binding("BindingContext.IsManualEntry",
                                                          source: spMyPage,
                                                          converter: notConvert as IValueConverter));

            //DELETE
            Grid gridDeleteOnly = new Grid
            {
                BackgroundColor = Color.FromHex("#DC595F"),
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill
            };

            var tapDeleteOnlyGestureRecognizer = new TapGestureRecognizer();
            // Uses the same delete command and list-view parameter as the manual-entry delete, so
            // both modes share one delete path.
            tapDeleteOnlyGestureRecognizer.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.DeleteStocktakeCommand", source: lvItems));
            tapDeleteOnlyGestureRecognizer.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvItems));
            gridDeleteOnly.GestureRecognizers.Add(tapDeleteOnlyGestureRecognizer);

            Image imageDeleteOnly = new Image
            {
                HeightRequest = 28,
                WidthRequest = 28,
                BackgroundColor = Color.Transparent,
                Source = "Delete.png",
            };
            Grid.SetColumn(imageDeleteOnly, 0);
            Grid.SetRow(imageDeleteOnly, 0);

            Grid gridDeleteOnly1 = new Grid
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Children =
                {
                    imageDeleteOnly
                }
            };

            gridDeleteOnly.Children.Add(gridDeleteOnly1);

            scannedEntryGrid.Children.Add(gridDeleteOnly, 0, 0);

            // The scanned-entry grid is added second and so is drawn above the manual-entry grid
            // when both are visible.
            mainGrid.Children.Add(manualEntryGrid);
            mainGrid.Children.Add(scannedEntryGrid);

            return mainGrid;
        }
    }
}
