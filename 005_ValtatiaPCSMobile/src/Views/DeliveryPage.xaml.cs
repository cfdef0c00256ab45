/*
 * Page code that hands its UI events to the DeliveryPageModel binding context: swipes store the
 * item index, the popup buttons close the popup (OK first selects a pallet), a focused picker is
 * stored, and leaving the date picker reloads deliveries.
 */
using Xamarin.Forms;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms.Xaml;
using Syncfusion.XForms.PopupLayout;
using Syncfusion.ListView.XForms;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DeliveryPage : BaseScannerPage
    {

        public DeliveryPage()
        {
            InitializeComponent();

            AddToolbarItem();

            lstDeliveryPallets.SwipeEnded += (s, e) =>
            {
                //remember which item is index 
                this.ViewModel.ItemIndex = e.ItemIndex;
            };
        }

        void AddToolbarItem()
        {
            ToolbarItem toolbarItem = new ToolbarItem();
            toolbarItem.Text = "Lookup";
            toolbarItem.Order = ToolbarItemOrder.Secondary;
            // The binding resolves against BindingContext, so this item only acts once the model
            // exposes LookupCommand.
            toolbarItem.SetBinding(MenuItem.CommandProperty, "LookupCommand");
            ToolbarItems.Add(toolbarItem);
        }

        /// <summary>
        /// The cast runs on every access and throws if BindingContext is not a DeliveryPageModel.
        /// </summary>
        public DeliveryPageModel ViewModel => (DeliveryPageModel)BindingContext;

        void ButCancel_Clicked(object sender, global::System.EventArgs e)
        {
            ViewModel.PopupClose();
        }

        void ButOk_Clicked(object sender, global::System.EventArgs e)
        {
            // The pallet is selected before the popup closes.
            ViewModel.SelectPallet();
            ViewModel.PopupClose();
        }

        void Picker_Focused(Picker sender, FocusEventArgs e)
        {
            if (sender != null)
            {
                ViewModel.SelectedPicker = sender;
            }
        }

        void DpkSelectedDate_Unfocused(global::System.Object sender, global::Xamarin.Forms.FocusEventArgs e)
        {
            // The list reloads when focus leaves the date picker, not on every date change.
            ViewModel.GetDeliveryList();
        }


    }
}
