/*
 * Builds the page's controls in code and binds them to view-model properties by name.
 */
using Valtatia.PCS.Mobile.Controls;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        /// <summary>
        /// The loading control is added to gGrid last, so it draws above the popup content.
        /// </summary>
        private void InitializeComponent()
        {
            gGrid = new Grid();
            Grid gPadding = new Grid();
            spPopup = new SfPopupLayout();
            pvPopup = new PopupView();
            Grid gContainer = new Grid();
            ScrollView svDetails = new ScrollView();
            Grid gDetails = new Grid();
            Controls.Loading loading = new Controls.Loading();

            Resources = new ResourceDictionary();
            Resources.Add("notConvert", new NotConverter());
            Title = "Order Delivery Validate";
            gPadding.Padding = new Thickness(5, 5, 5, 5);

            spPopup.StaysOpen = true;

            spPopup.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");
            pvPopup.SetBinding(VisualElement.HeightRequestProperty, "PopupHeight");
            pvPopup.ShowFooter = false;
            pvPopup.SetBinding(PopupView.HeaderTitleProperty, "PopupTitle");
            PopupStyle psPopup = new PopupStyle();
            psPopup.HeaderBackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"];
            psPopup.HeaderFontAttribute = FontAttributes.Bold;
            psPopup.HeaderTextAlignment = global::Xamarin.Forms.TextAlignment.Center;
            psPopup.HeaderTextColor = (Color)Application.Current.Resources["NavigationBarTextColor"];
            pvPopup.PopupStyle = psPopup;
            pvPopup.ContentTemplate = new DataTemplate(new PopupContentTemplate { root = this }.LoadDataTemplate);

            spPopup.PopupView = pvPopup;

            gContainer.RowSpacing = 0;
            gContainer.ColumnSpacing = 0;
            gContainer.Padding = new Thickness(0, 0, 0, 0);

            gDetails.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
            gDetails.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
            gDetails.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
            gDetails.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
            gDetails.RowDefinitions.Add(new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });

            gDetails.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
            gDetails.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
            gDetails.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
            gDetails.ColumnDefinitions.Add(new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });

            lblVehicleLabel = new Label() { Text = "Delivery:", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)), FontAttributes = FontAttributes.Bold };
            lblVehicleLabel.SetValue(Grid.RowProperty, 0);
            lblVehicleLabel.SetValue(Grid.ColumnProperty, 0);
            gDetails.Children.Add(lblVehicleLabel);

            lblVehicle = new Label() { FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)) };
            lblVehicle.SetBinding(Label.TextProperty, "VehicleLabel");
            lblVehicle.SetValue(Grid.RowProperty, 0);
            lblVehicle.SetValue(Grid.ColumnProperty, 1);
            lblVehicle.SetValue(Grid.ColumnSpanProperty,3);
            gDetails.Children.Add(lblVehicle);

            btnNew = new Button() { Text = "New", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)) };
            btnNew.SetBinding(Button.CommandProperty, "NewCommand");
            btnNew.SetValue(Grid.RowProperty, 1);
            btnNew.SetValue(Grid.ColumnProperty, 0);
            gDetails.Children.Add(btnNew);

            btnOpen = new Button() { Text = "Open", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)) };
            btnOpen.SetBinding(Button.CommandProperty, "OpenCommand");
            btnOpen.SetValue(Grid.RowProperty, 1);
            btnOpen.SetValue(Grid.ColumnProperty, 1);
            gDetails.Children.Add(btnOpen);

            btnDeliveryInfo = new Button() { Text = "Info", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)) };
            btnDeliveryInfo.SetBinding(Button.IsEnabledProperty, "AllowUpdate");
            btnDeliveryInfo.Clicked += btnDeliveryInfo_Clicked;
            btnDeliveryInfo.SetValue(Grid.RowProperty, 1);
            btnDeliveryInfo.SetValue(Grid.ColumnProperty, 2);
            gDetails.Children.Add(btnDeliveryInfo);

            btnSerial = new Button() { Text = "Serial", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)) };
            btnSerial.Clicked += btnSerial_Clicked;
            btnSerial.SetValue(Grid.RowProperty, 1);
            btnSerial.SetValue(Grid.ColumnProperty, 3);
            gDetails.Children.Add(btnSerial);

            lblOrder = new Label() { Text = "Order:", FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)), FontAttributes = FontAttributes.Bold };
            lblOrder.SetValue(Grid.RowProperty, 2);
            lblOrder.SetValue(Grid.ColumnProperty, 0);
            gDetails.Children.Add(lblOrder);

            pOrders = new Picker() { FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Picker))};
            pOrders.SetBinding(Picker.ItemsSourceProperty, "OrderSerialList");
            pOrders.SetBinding(Picker.SelectedItemProperty, "SelectedOrderSerial");
            pOrders.ItemDisplayBinding = new Binding("OrderDescription");
            pOrders.SetValue(Grid.RowProperty, 2);
            pOrders.SetValue(Grid.ColumnProperty, 1);
            pOrders.SetValue(Grid.ColumnSpanProperty, 3);
            gDetails.Children.Add(pOrders);

            lblPickedQty = new Label() { FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)), FontAttributes = FontAttributes.Bold };
            lblPickedQty.SetBinding(Label.TextProperty, "SelectedOrderSerial.OrderPickedQty", stringFormat: "Picked: {0}");
            lblPickedQty.SetValue(Grid.RowProperty, 3);
            lblPickedQty.SetValue(Grid.ColumnProperty, 0);
            lblPickedQty.SetValue(Grid.ColumnSpanProperty, 2);
            gDetails.Children.Add(lblPickedQty);

            lblValidatedQty = new Label() { FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)), FontAttributes = FontAttributes.Bold };
            lblValidatedQty.SetBinding(Label.TextProperty, "SelectedOrderSerial.OrderValidatedQty", stringFormat: "Validated: {0}");
            lblValidatedQty.SetValue(Grid.RowProperty, 3);
            lblValidatedQty.SetValue(Grid.ColumnProperty, 2);
            lblValidatedQty.SetValue(Grid.ColumnSpanProperty, 2);
            gDetails.Children.Add(lblValidatedQty);

            slvList = new SfListView();
            slvList.SetBinding(SfListView.ItemsSourceProperty, "DeliveryValidatedList");
            slvList.SetValue(SfListView.AllowSwipingProperty, true);
            slvList.SetValue(SfListView.AutoFitModeProperty, AutoFitMode.Height);
            slvList.SetValue(SfListView.SwipeOffsetProperty, 160.0);
            slvList.SetValue(Grid.RowProperty, 4);
            slvList.SetValue(Grid.ColumnSpanProperty, 4);
            slvList.HeaderTemplate = new DataTemplate(CreateDeliveryValidatedHeader);
            slvList.ItemTemplate = CreateValidatedLineTemplate();
            slvList.RightSwipeTemplate = CreateSwipeTemplate();
            gDetails.Children.Add(slvList);

            svDetails.Content = gDetails;
            gContainer.Children.Add(svDetails);
            spPopup.Content = gContainer;
            gPadding.Children.Add(spPopup);
            gGrid.Children.Add(gPadding);
            gGrid.Children.Add(loading);
            Content = gGrid;
        }
    }
}
