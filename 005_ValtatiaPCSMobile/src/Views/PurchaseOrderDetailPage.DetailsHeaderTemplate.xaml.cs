/*
 * Builds, in code, a header row of five bold column titles on a colored background.
 * LoadDataTemplate creates the grid and calls AddHeaderLabel once per title. Both methods get
 * their color and style through FindStaticResource, which searches parentValues before the
 * application resources. The header grid is wrapped in an outer grid, and that outer grid is what
 * gets returned.
 */
using System.Collections.Generic;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        private sealed partial class DetailsViewTemplate
        {
            /// <summary>
            /// Returns a new root Grid on each call, and throws KeyNotFoundException through
            /// FindStaticResource if GridHeaderColor or LabelBoldStyle cannot be found.
            /// </summary>
            internal object LoadDataTemplate()
            {
                Grid headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5.0, 0.0, 5.0, 10.0)
                };
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The five Star columns split the width equally, so each title gets one fifth; a
                // sixth label would need a sixth column here.
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                AddHeaderLabel(headerGrid, "Or'd Qty", 0);
                AddHeaderLabel(headerGrid, "Type", 1);
                AddHeaderLabel(headerGrid, "WB", 2);
                AddHeaderLabel(headerGrid, "Rec'd Qty", 3);
                AddHeaderLabel(headerGrid, "Rec'd Wgt", 4);

                Grid rootGrid = new Grid();
                rootGrid.Children.Add(headerGrid);
                return rootGrid;
            }

            private void AddHeaderLabel(Grid grid, string text, int column)
            {
                Label label = new Label
                {
                    Text = text,
                    Style = (Style)FindStaticResource("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                // Without SetColumn the label would default to column 0 and overlap the first
                // title.
                Grid.SetColumn(label, column);
                grid.Children.Add(label);
            }

            private object FindStaticResource(string key)
            {
                // Entries are checked in order, so the first VisualElement holding the key wins;
                // entries that are not VisualElements are skipped.
                foreach (object parent in parentValues)
                {
                    if (parent is VisualElement element && element.Resources.TryGetValue(key, out object value))
                        return value;
                }

                // Application resources are only consulted when no entry in parentValues held the
                // key.
                if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out object appValue))
                    return appValue;

                throw new KeyNotFoundException($"StaticResource not found for key {key}");
            }
        }
    }
}
