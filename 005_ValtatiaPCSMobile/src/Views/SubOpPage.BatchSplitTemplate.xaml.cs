/*
 * Builds the row template for a list of batch split entries. Each row is a three-column grid of
 * labels bound to the item's BatchID, BatchNo and BatchDescription. The property is part of
 * SubOpPage and has no other state.
 */
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SubOpPage : BaseScannerPage
    {
        /// <summary>
        /// Each read of this property returns a new DataTemplate, and its factory runs once for
        /// every row view created, so no row shares controls with another.
        /// </summary>
        DataTemplate BatchSplitDataTemplate { get {
                
                return new DataTemplate(() =>
                {
                    // One Auto-height row with three star columns gives each label an equal third
                    // of the width left after the 5-unit side padding.
                    Grid grid = new Grid()
                    {
                        RowSpacing = 1,
                        Padding = new Thickness(5, 0, 5, 10),
                        RowDefinitions =
                    {
                        new RowDefinition { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") }
                    },
                        ColumnDefinitions =
                    {
                        new ColumnDefinition{ Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*")},
                        new ColumnDefinition{ Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*")},
                        new ColumnDefinition{ Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*")}
                    }
                    };
                    // MaxLines of 2 keeps the Auto row from growing with long text, and centering
                    // lines up a one-line label with a two-line neighbour.
                    Label lblName = new Label
                    {
                        MaxLines = 2,
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                    };
                    lblName.SetBinding(Label.TextProperty, new Binding("BatchID"));
                    // This overload takes the column first and then the row, so this places the
                    // label at column 0, row 0.
                    grid.Children.Add(lblName, 0, 0);
                    Label lbl1 = new Label
                    {
                        MaxLines = 2,
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                    };
                    // The binding resolves against the row's item, like the other two labels.
                    lbl1.SetBinding(Label.TextProperty, new Binding("BatchNo"));
                    grid.Children.Add(lbl1, 1, 0);
                    Label lbl2 = new Label
                    {
                        MaxLines = 2,
                        VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center"),
                    };
                    lbl2.SetBinding(Label.TextProperty, new Binding("BatchDescription"));
                    // The description goes in the third column, the last one defined above.
                    grid.Children.Add(lbl2, 2, 0);

                    return grid;
                });
            
            } }


        
    }
}
