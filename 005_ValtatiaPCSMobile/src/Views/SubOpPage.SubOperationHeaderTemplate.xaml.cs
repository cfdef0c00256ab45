/*
 * Builds the header row template for a sub-operation grid: three equal-width columns labelled ID,
 * No and Desc. Background colour and label style are looked up by key, first in the page's
 * resources and then the application's, and a missing key leaves the default.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Interfaces;
using Plugin.SimpleAudioPlayer;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.Barcoding;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SubOpPage : BaseScannerPage
    {
        #region Props

        #endregion

        #region Constructors
        #endregion

        #region Events

        #endregion

        #region Methods
        #region Templates

        private DataTemplate CreateSubOperationHeaderTemplate()
        {
            // The lambda runs each time the template is instantiated, so every header gets its own
            // Grid and labels.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10)
                };

                // The pattern match skips assignment when the key is missing or not a Color.
                if (FindSubOperationResource("GridHeaderColor") is Color headerColor)
                    grid.BackgroundColor = headerColor;

                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three star columns split the width into thirds, matching columns 0 to 2 below.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                grid.Children.Add(CreateSubOperationHeaderLabel("ID", 0));
                grid.Children.Add(CreateSubOperationHeaderLabel("No", 1));
                grid.Children.Add(CreateSubOperationHeaderLabel("Desc", 2));

                return grid;
            });
        }

        private Label CreateSubOperationHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = FindSubOperationResource("LabelBoldStyle") as Style,
                VerticalTextAlignment = TextAlignment.Center
            };
            Grid.SetColumn(label, column);
            return label;
        }

        private object FindSubOperationResource(string key)
        {
            // Page resources win over an application resource with the same key.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;

            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;

            return null;
        }

        #endregion

        #region Hardware
               

        
        #endregion

        #region Operation

        

        #endregion
        #endregion
    }
}
