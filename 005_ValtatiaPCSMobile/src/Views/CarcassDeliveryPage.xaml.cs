using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CarcassDeliveryPage : BaseScannerPage
    {
		///<summary>Loading image in row dynamically</summary>
		Image rightDeliveryItemImage;

		//<summary>Constructor.</summary>
		public CarcassDeliveryPage()
        {
            InitializeComponent();
			dgCarcassDeliveryItems.RightSwipeTemplate = CreateDeleteItemTemplate();
        }

		///<summary>ViewModel.</summary>
		public CarcassDeliveryPageModel ViewModel
		{
			get { return (CarcassDeliveryPageModel)BindingContext; }
		}

		/// <summary>
		/// Event that handle loading image in the swipeview item
		/// </summary>
		void RightImageDeleteItem_BindingContextChanged(object sender, EventArgs e)
		{
			// Each image is wired once; a row that already has a tap gesture is skipped, so
			// later rebinding or recycling never adds a second tap gesture.
			rightDeliveryItemImage = sender as Image;
			var rowView = ((rightDeliveryItemImage.Parent).Parent) as View;
			if (!rowView.GestureRecognizers.OfType<TapGestureRecognizer>().Any())
			{
				//add a Tap gesture (command) in the image item
				(rowView.GestureRecognizers).Add(new TapGestureRecognizer
				{
					//when the command is called
					Command = ViewModel.DeleteDeliveryItemCommand
				});
			}
		}

		/// <summary>
		/// Event that handle select details row
		/// </summary>
		void DgCarcassDeliveryItems_SwipeEnded(object sender, Syncfusion.SfDataGrid.XForms.SwipeEndedEventArgs e)
		{
			// SwipeEnded row indices count the header row, so data row 0 is grid row 1;
			// subtracting 1 maps grid row 3 to list item 2.
			var rowIndex = e.RowIndex - 1;

			// ElementAtOrDefault returns null for an index outside the list (for example -1 from a
			// header swipe), so nothing is selected instead of the indexer throwing.
			if (ViewModel.CarcassDeliveryItemList.ElementAtOrDefault(rowIndex) != null)
				ViewModel.SelectedDeliveryItem = ViewModel.CarcassDeliveryItemList[rowIndex];
			else
				ViewModel.SelectedDeliveryItem = null;
		}

		/// <summary>
		/// Set the selected Picker
		/// </summary>
		void Picker_Focused(global::Xamarin.Forms.Picker sender, FocusEventArgs e)
		{
			// Remembers the picker that has focus so the view model knows which picker it is
			// working with.
			if (sender != null)
				ViewModel.SelectedPicker = sender;
		}

		/// <summary>
		/// New carcass delivery
		/// </summary>
		void BtnNew_Clicked(object sender, EventArgs e)
		{
			ViewModel.NewDelivery();
		}

        /// <summary>
        /// Clear everything
        /// </summary>
        void BtnClear_Clicked(object sender, EventArgs e)
		{
			ViewModel.ClearForm();
        }

        /// <summary>
        /// Get the weight
        /// </summary>
        void BtnGetWeight_Clicked(object sender, EventArgs e)
        {
			ViewModel.GetWeight();
        }

		/// <summary>
		/// Close popup
		/// </summary>
		void BtnClose_Clicked(object sender, EventArgs e)
		{
			ViewModel.IsPopup = false;
		}

		/// <summary>
		/// Select delivery
		/// </summary>
		void BtnSelectDelivery_Clicked(object sender, EventArgs e)
		{
			ViewModel.SelectDelivery();
		}

		/// <summary>
		/// Select update delivery
		/// </summary>
		void BtnUpdateDelivery_Clicked(object sender, EventArgs e)
		{
			ViewModel.SelectUpdateDelivery();
		}

        void DtpDeliveryDate_Unfocused(object sender, FocusEventArgs e)
		{ }

		/// <summary>
		/// Show popup
		/// </summary>
		void BtnSearch_Clicked(object sender, EventArgs e)
		{
			// Opens the popup in mode 0, the search view; other modes are set from the view model.
			ViewModel.ShowPopup(0);
		}

		/// <summary>
		/// Save delivery
		/// </summary>
		void BtnSaveDelivery_Clicked(object sender, EventArgs e)
		{
			ViewModel.UpdateDelivery();
		}

		/// <summary>
		/// Update delivery list
		/// </summary>
		void DtpDeliveryDate_DateSelected(object sender, DateChangedEventArgs e)
		{
			// A new date reloads the deliveries shown for that day.
			ViewModel.GetDeliveries();
		}

		/// <summary>
		/// Add a new kill
		/// </summary>
		void BtnAdd_Clicked(object sender, EventArgs e)
		{
			ViewModel.AddKill();
		}

		/// <summary>
		/// Ok to set a manual tare factor
		/// </summary>
		void BtnManualTareOk_Clicked(object sender, EventArgs e)
		{
			ViewModel.SetManualTare();
		}
	}
}
