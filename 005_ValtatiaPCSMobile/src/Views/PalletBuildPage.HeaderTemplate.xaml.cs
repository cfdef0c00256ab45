/*
 * Builds the header row for a list as a DataTemplate: a three-column grid of equal widths holding
 * bold labels for serial, code and expiry date, with colour and style looked up on the page first
 * and then on the application.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class PalletBuildPage : BasePalletBuildPage
	{
		private DataTemplate CreateHeaderTemplate()
		{
			// The factory runs each time the template is realized, so every header gets its own
			// grid and labels.
			return new DataTemplate(() =>
			{
				Grid grid = new Grid
				{
					BackgroundColor = (Color)LookupStaticResource("GridHeaderColor"),
					Padding = new Thickness(5.0, 0.0, 5.0, 10.0),
					RowDefinitions =
					{
						new RowDefinition
						{
							Height = GridLength.Auto
						}
					},
					ColumnDefinitions =
					{
						new ColumnDefinition
						{
							Width = GridLength.Star
						},
						new ColumnDefinition
						{
							Width = GridLength.Star
						},
						new ColumnDefinition
						{
							Width = GridLength.Star
						}
					}
				};
				grid.Children.Add(CreateHeaderLabel("Serial", 0));
				grid.Children.Add(CreateHeaderLabel("Code", 1));
				grid.Children.Add(CreateHeaderLabel("Exp Date", 2));
				return grid;
			});
		}

		private Label CreateHeaderLabel(string text, int column)
		{
			Label label = new Label
			{
				Text = text,
				Style = (Style)LookupStaticResource("LabelBoldStyle"),
				VerticalTextAlignment = TextAlignment.Center
			};
			// Only the column is set, so each label sits in row 0, the grid's single auto-height
			// row.
			Grid.SetColumn(label, column);
			return label;
		}

		/// <summary>
		/// Page resources win over application resources with the same key; null comes back when
		/// neither holds it.
		/// </summary>
		private object LookupStaticResource(string key)
		{
			if (Resources != null && Resources.TryGetValue(key, out object value))
			{
				return value;
			}
			if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
			{
				return value;
			}
			return null;
		}
	}
}
