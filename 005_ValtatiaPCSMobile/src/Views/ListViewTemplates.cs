using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	/// <summary>
	/// The views BuildBatchPage's XAML names for its batch details list (declared nowhere else): a
	/// line's date, size and weight; the header (the page sets its own header template over it); and
	/// the swipe's delete, which runs the page model's DeleteCommand.
	/// </summary>
	public class ListViewRow : Grid
	{
		public ListViewRow()
		{
			Padding = new Thickness(5, 0, 5, 10);
			ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			string[] astrColumns = { "BatchDetailsDate", "SizeDescription", "BatchDetailsWeight" };
			for (int intColumn = 0; intColumn < astrColumns.Length; intColumn++)
			{
				var lblValue = new Label { VerticalTextAlignment = TextAlignment.Center };
				lblValue.SetBinding(Label.TextProperty, astrColumns[intColumn]);
				Children.Add(lblValue, intColumn, 0);
			}
		}
	}

	public class ListViewHeader : ContentView
	{
	}

	public class ListViewRightSwipe : Grid
	{
		public ListViewRightSwipe()
		{
			BackgroundColor = Color.FromHex("#DC5960");
			var btnDelete = new Button { Text = "Delete", BackgroundColor = Color.Transparent, TextColor = Color.White };
			btnDelete.SetBinding(Button.CommandProperty, new Binding("BindingContext.DeleteCommand", source: new RelativeBindingSource(RelativeBindingSourceMode.FindAncestor, typeof(Syncfusion.ListView.XForms.SfListView))));
			Children.Add(btnDelete);
		}
	}
}
