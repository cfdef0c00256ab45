/*
 * Sets the sales order list's row template when the page is built: order number, quantity with no
 * decimals (1,250) and transfer date as day/month/year.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class StockTransferPage : BaseStockTransferPage
	{
		public StockTransferPage()
		{
			// The row template is assigned here, so every sales order row uses it from
			// construction on.
			InitializeComponent();
		}

		/// <summary>
		/// Each row: order number takes leftover width; quantity gets 40, date 100.
		/// </summary>
		private void InitializeComponent()
		{
			SalesOrdersList.ItemTemplate = new DataTemplate(() =>
			{
				var grid = new Grid
				{
					RowSpacing = 1,
					Padding = new Thickness(5, 0, 5, 10),
				};

				grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
				grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
				grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(40) });
				grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });

				// Salesorder no
				var salesorderlabel = new Label();
				salesorderlabel.SetBinding(Label.TextProperty, new Binding("SalesOrderNumber"));
				salesorderlabel.VerticalTextAlignment = TextAlignment.Center;
				grid.Children.Add(salesorderlabel, 0, 0);

				// Qty to transfer
				var qtyToTransfer = new Label();
				qtyToTransfer.SetBinding(Label.TextProperty, new Binding("TransferRequestQty", stringFormat: "{0:N0}"));
				qtyToTransfer.VerticalTextAlignment = TextAlignment.Center;
				grid.Children.Add(qtyToTransfer, 1, 0);

				// Transfer Date
				var TransferDate = new Label();
				TransferDate.SetBinding(Label.TextProperty, new Binding("TransferDate", stringFormat: "{0:dd/MM/yyyy}"));
				TransferDate.VerticalTextAlignment = TextAlignment.Center;
				grid.Children.Add(TransferDate, 2, 0);

				return grid;
			});
		}
	}
}
