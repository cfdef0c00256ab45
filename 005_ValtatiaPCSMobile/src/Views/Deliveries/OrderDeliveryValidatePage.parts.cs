/*
 * Holds the page's fields for its named controls, plus small template holders that keep a
 * reference to the page and, on each LoadDataTemplate call, build a view from one of the page's
 * DataTemplate factory methods.
 */
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
	public partial class OrderDeliveryValidatePage : BaseScannerPage
	{
		#region Named parts
		private Grid gGrid;
		private SfPopupLayout spPopup;
		private PopupView pvPopup;
		private Label lblVehicleLabel;
		private Label lblVehicle;
		private Button btnNew;
		private Button btnOpen;
		private Button btnDeliveryInfo;
		private Button btnSerial;
		private Label lblOrder;
		private Picker pOrders;
		private Label lblPickedQty;
		private Label lblValidatedQty;
		private SfListView slvList;
		#endregion

		#region Templates
		private sealed partial class PopupContentTemplate
		{
			internal OrderDeliveryValidatePage root;
		}

		/// <summary>The delivery list's header in the delivery selection popup.</summary>
		private sealed class DeliveryHeaderTemplate
		{
			/// <summary>
			/// Must be set before LoadDataTemplate is called, or dereferencing it throws
			/// NullReferenceException.
			/// </summary>
			internal OrderDeliveryValidatePage root;

			/// <summary>
			/// CreateContent runs the template factory again, so each call returns a new view
			/// instead of a shared one.
			/// </summary>
			internal object LoadDataTemplate() => root.CreateDeliveryHeaderTemplate().CreateContent();
		}

		/// <summary>A delivery row in the delivery selection popup.</summary>
		private sealed class DeliveryItemTemplate
		{
			internal OrderDeliveryValidatePage root;

			internal object LoadDataTemplate() => root.CreateDeliveryItemTemplate().CreateContent();
		}
		#endregion
	}
}
