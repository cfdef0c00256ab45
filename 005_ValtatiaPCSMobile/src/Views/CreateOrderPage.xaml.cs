/*
 * Code-behind that passes list swipes, taps and popup button clicks to the bound
 * CreateOrderPageModel, which holds the page's state.
 */
using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class CreateOrderPage : BaseScannerPage
	{
		public CreateOrderPage()
		{
			InitializeComponent();

			this.lstOrderDetailList.SwipeEnded += (s, e) =>
			{
				// Records the swiped row's index and clears any list selection.
				this.ViewModel.ItemIndex = e.ItemIndex;
				this.lstOrderDetailList.SelectedItem = null;
			};
		}

		/// <summary>
		/// The cast throws if BindingContext is not a CreateOrderPageModel.
		/// </summary>
		public CreateOrderPageModel ViewModel => (CreateOrderPageModel)this.BindingContext;

		private void LstOrderDetailList_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
		{
			if (e.ItemData is SMSOrderDetail && e.ItemData != null) {
				// Only SMSOrderDetail rows update the note.
				this.ViewModel.Note = ((SMSOrderDetail)e.ItemData).OrderItemNote;
			}
		}

		private void BtnCancel_Clicked(object sender, EventArgs e)
		{
			this.ViewModel.IsPopup = false;
		}

		private void SelectEntry_Focused(object sender, FocusEventArgs e)
		{

		}

		private void BtnNew_Clicked(object sender, EventArgs e)
		{
			// Like Cancel, this closes the popup.
			this.ViewModel.IsPopup = false;
		}
	}
}
