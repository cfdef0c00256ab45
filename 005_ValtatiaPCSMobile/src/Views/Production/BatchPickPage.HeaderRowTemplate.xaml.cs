/*
 * Builds in code the header row shown above the batch-pick list: a grid with a themed background,
 * seven equal-width columns and six bold captions. LoadDataTemplate creates the grid and calls
 * AddHeaderLabel once per caption. Both look up colours and styles through FindResource, which
 * searches the given owners, then parentValues, then the application resources, and throws if the
 * key is found nowhere.
 */
using Valtatia.PCS.Mobile.Controls;
using FreshMvvm;
using Newtonsoft.Json;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    public partial class BatchPickPage : BaseScannerPage
    {
        private sealed partial class HeaderRowTemplate
        {
            /// <summary>The scopes searched for resources after the owners given, innermost first.</summary>
            internal object[] parentValues = new object[0];

            internal object LoadDataTemplate()
            {
                Grid grid = new Grid();
                // The cast throws if the resource found under this key is not a Color.
                grid.BackgroundColor = (Color)FindResource("GridHeaderColor", grid);
                // Padding is 5 on the left and right, none on top and 10 below the 40-unit row.
                grid.Padding = new Thickness(5.0, 0.0, 5.0, 10.0);
                grid.RowDefinitions.Add(new RowDefinition
                {
                    Height = new GridLength(40)
                });
                // All seven star columns split the width equally, so each takes one seventh.
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                grid.ColumnDefinitions.Add(new ColumnDefinition
                {
                    Width = GridLength.Star
                });
                // Captions fill columns 0 to 5, so the seventh column stays empty.
                AddHeaderLabel(grid, "Code", 0);
                AddHeaderLabel(grid, "Desc", 1);
                AddHeaderLabel(grid, "Qty R", 2);
                AddHeaderLabel(grid, "Wgt R", 3);
                AddHeaderLabel(grid, "Qty pi", 4);
                AddHeaderLabel(grid, "Wgt Pi", 5);
                return grid;
            }

            private void AddHeaderLabel(Grid grid, string text, int column)
            {
                Label label = new Label
                {
                    Text = text
                };
                // The label is passed before the grid, so its own resources win over the grid's.
                label.Style = (Style)FindResource("LabelMediumBoldStyle", label, grid);
                label.VerticalTextAlignment = TextAlignment.Center;
                Grid.SetColumn(label, column);
                grid.Children.Add(label);
            }

            private object FindResource(string key, params object[] owners)
            {
                // Owners are searched in the order given, then parentValues, and the first match
                // wins.
                foreach (object owner in owners.Concat(parentValues))
                {
                    // A null owner, or one that is neither a VisualElement nor an Application,
                    // gives null and is skipped.
                    ResourceDictionary resources = (owner as VisualElement)?.Resources ?? (owner as Application)?.Resources;
                    if (resources != null && resources.TryGetValue(key, out object value))
                    {
                        return value;
                    }
                }
                // The application-wide dictionary is the last fallback.
                if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out object applicationValue))
                {
                    return applicationValue;
                }
                // A missing key fails the whole template build, with empty line info.
                throw new XamlParseException($"StaticResource not found for key {key}", new XmlLineInfo());
            }
        }
    }
}
