/*
 * Builds a list of pallet entries: each add takes the typed pallet ID and chosen bay and appends
 * them to the shared AppData.SubOpInserted collection, which the grid displays. Init restores the
 * entry layout with the overlay hidden, while the demo-menu handler shows a demo image overlay and
 * hides the entry controls.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using FreshMvvm;
using Syncfusion.XForms.PopupLayout;
using System;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SubOpPage : BaseScannerPage
    {
        #region Data
        #endregion

        #region Ctor

        public SubOpPage()
        {
            InitializeComponent();
            
            // Runs the submit handler whenever the base page raises its granted callback, not only
            // on a button tap.
            _on_listener_granted += _el_Button_Submit_Clicked;

            // The grid is given the shared AppData collection itself, so it lists whatever that
            // collection holds.
            _el_DataGrid.ItemsSource = AppData.SubOpInserted;
        }

        #endregion

        #region Methods
        #region overrides
        public override void Init(object initData)
        {
            _el_Frm1.MinimumWidthRequest = 300;
            _el_Frm1.MinimumHeightRequest = 100;
            _el_Overlay.IsVisible = false;

            _el_Image1.Source = "";
            _el_ButtonAdd.IsVisible = true;
            _el_DataGrid.IsVisible = true;
            _el_ButtonSubmit.IsVisible = true;
            
            _el_ButtonAdd.WidthRequest = 50;
            _el_ButtonAdd.TextColor = Color.Black;
            _el_ButtonAdd.Text = "+";
            // Preselecting the first bay keeps SelectedItem set when the add handler calls
            // ToString on it.
            _el_PickerBay.SelectedIndex = 0;
        }

        protected override void _btn_DemoMenu_Clicked(object sender, EventArgs e)
        {
            _el_Frm1.MinimumWidthRequest = 300;
            _el_Frm1.MinimumHeightRequest = 100;
            _el_Overlay.IsVisible = true;

            _el_Image1.Source = AppManager.GetImageByto("Demo_Popup.jpg");
            _el_ButtonAdd.IsVisible = false;
            _el_DataGrid.IsVisible = false;
            _el_ButtonSubmit.IsVisible = false;
        }
        #endregion

        #region events
        void _el_Button_Submit_Clicked(object sender, EventArgs e)
        {

        }

        void _el_ButtonAdd_Clicked(object sender, EventArgs e)
        {
            // Each tap appends one item, even when the pallet field is blank or repeats an earlier
            // ID.
            AppData.SubOpInserted.Add(new Models.SubOpItem
            {
                PalletID = _el_EntryPalletInput.Text,
                PalletNote = _el_PickerBay.SelectedItem.ToString(),
            });

            // Only the pallet field is cleared; the bay selection carries over to the next entry.
            _el_EntryPalletInput.Text = "";
        }
        #endregion

        #endregion
    }
}
