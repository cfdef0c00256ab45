/*
 * Constructs the stock transfer page: it passes the given view model to a StockTransferDM update,
 * then loads the page's XAML.
 */
using Valtatia.PCS.Mobile.Controls;
using Plugin.Settings;
using Syncfusion.DataSource;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class StockTransferPage : BaseStockTransferPage
	{
		#region Constructor
		public StockTransferPage(StockTransfer_VM m_StockTransfer_VM)
		{
			// This runs before InitializeComponent, so the update finishes before any XAML-defined
			// controls exist.
			new StockTransferDM().UpdateEntity(m_StockTransfer_VM,false,false);

			InitializeComponent();

		}
		#endregion
	}
}
