/*
 * Builds the purchase order page in code as a popup holding two layouts, toggled by
 * IsVisionCustom, each with its own swipeable item list bound to OrderDetailList.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        /// <summary>
        /// Each loader's parentValues array holds its own DataTemplate, so it is set only after
        /// that template is created from the loader's LoadDataTemplate.
        /// </summary>
        private void InitializeComponent()
        {
            var notConverter = new NotConverter();
            var resources = new ResourceDictionary();
            Resources = resources;
            resources.Add("notConvert", notConverter);
            Title = "Purchase Order";

            var rootGrid = new Grid();

            popupOrderDetails = new SfPopupLayout();
            popupOrderDetails.SetValue(SfPopupLayout.StaysOpenProperty, true);
            popupOrderDetails.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");
            popupOrderDetails.Closed += popupOrderDetails_Closed;

            var popupView = new PopupView
            {
                AutoSizeMode = AutoSizeMode.Height,
                VerticalOptions = LayoutOptions.CenterAndExpand,
                HorizontalOptions = LayoutOptions.CenterAndExpand,
                ShowCloseButton = true,
                ShowFooter = false
            };
            popupView.SetBinding(PopupView.IsFullScreenProperty, "IsFullScreen");
            popupView.SetBinding(PopupView.HeaderTitleProperty, "PopupTitle");
            popupView.PopupStyle = new PopupStyle
            {
                HeaderBackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"],
                HeaderFontAttribute = FontAttributes.Bold,
                HeaderTextAlignment = TextAlignment.Center,
                HeaderTextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
            };

            var popupContentLoader = new PopupContentTemplate { root = this };
            var popupContentTemplate = new DataTemplate(popupContentLoader.LoadDataTemplate);
            popupContentLoader.parentValues = new object[] { popupContentTemplate, popupView, popupOrderDetails, rootGrid, this };
            popupView.ContentTemplate = popupContentTemplate;
            popupOrderDetails.PopupView = popupView;

            var popupGrid = new Grid { RowSpacing = 0, ColumnSpacing = 0, Padding = new Thickness(0) };
            var scrollView = new ScrollView { BackgroundColor = Color.Transparent };
            var contentStack = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HeightRequest = 200,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };

            var labelBoldStyle = (Style)Application.Current.Resources["LabelBoldStyle"];
            var smallFontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button));

            // Standard layout
            var standardLayout = new StackLayout();
            standardLayout.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsVisionCustom", converter: notConverter));

            var orderHeaderGrid = new Grid
            {
                Padding = new Thickness(5, 5, 5, 5),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(150) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            var purchaseOrderCaption = new Label
            {
                Text = "Purchase Order:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            orderHeaderGrid.Children.Add(purchaseOrderCaption, 0, 0);

            lblPurchaseOrderNo = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            lblPurchaseOrderNo.SetBinding(Label.TextProperty, "PurchaseOrderNo");
            orderHeaderGrid.Children.Add(lblPurchaseOrderNo, 1, 0);

            var cartonGrid = new Grid
            {
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            var cartonCaption = new Label
            {
                Text = "Carton Count Total: ",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            cartonGrid.Children.Add(cartonCaption, 0, 0);

            var cartonTotal = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            cartonTotal.SetBinding(Label.TextProperty, "CartonCountTotal");
            cartonGrid.Children.Add(cartonTotal, 1, 0);

            orderHeaderGrid.Children.Add(cartonGrid, 0, 2, 1, 2);
            standardLayout.Children.Add(orderHeaderGrid);

            var noPoButtonsGrid = new Grid
            {
                Padding = new Thickness(0, 0, 0, 0),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto }
                }
            };
            noPoButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, "SelectedPurchaseOrder.IsNoPO");

            var createPalletButton = new Button { FontSize = smallFontSize };
            createPalletButton.SetBinding(Button.TextProperty, "CreatePallet");
            createPalletButton.SetBinding(Button.CommandProperty, "CreatePalletCommand");
            noPoButtonsGrid.Children.Add(createPalletButton, 0, 0);

            var additionalInfoButton = new Button { Text = "Additional Info", FontSize = smallFontSize };
            additionalInfoButton.SetBinding(Button.CommandProperty, "EditCommand");
            noPoButtonsGrid.Children.Add(additionalInfoButton, 1, 0);

            var locationButton = new Button { FontSize = smallFontSize };
            locationButton.SetBinding(Button.TextProperty, "Location");
            locationButton.SetBinding(Button.CommandProperty, "LocationCommand");
            noPoButtonsGrid.Children.Add(locationButton, 2, 0);

            var selectProductButton = new Button { Text = "Select Product", FontSize = smallFontSize };
            selectProductButton.SetBinding(Button.CommandProperty, "SelectProductCommand");
            noPoButtonsGrid.Children.Add(selectProductButton, 3, 0);

            standardLayout.Children.Add(noPoButtonsGrid);

            var poButtonsGrid = new Grid
            {
                Padding = new Thickness(0, 0, 0, 0),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto }
                }
            };
            poButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("SelectedPurchaseOrder.IsNoPO", converter: notConverter));

            var poCreatePalletButton = new Button();
            poCreatePalletButton.SetBinding(Button.TextProperty, "CreatePallet");
            poCreatePalletButton.SetBinding(Button.CommandProperty, "CreatePalletCommand");
            poButtonsGrid.Children.Add(poCreatePalletButton, 0, 0);

            var poAdditionalInfoButton = new Button { Text = "Additional Info" };
            poAdditionalInfoButton.SetBinding(Button.CommandProperty, "EditCommand");
            poButtonsGrid.Children.Add(poAdditionalInfoButton, 1, 0);

            var poLocationButton = new Button();
            poLocationButton.SetBinding(Button.TextProperty, "Location");
            poLocationButton.SetBinding(Button.CommandProperty, "LocationCommand");
            poButtonsGrid.Children.Add(poLocationButton, 2, 0);

            standardLayout.Children.Add(poButtonsGrid);

            var itemsGrid = new Grid
            {
                Padding = new Thickness(5, 5, 5, 5),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Star }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            var itemsCaption = new Label
            {
                Text = "List Of Items:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            itemsGrid.Children.Add(itemsCaption, 0, 0);

            var orderStatus = new Label { Style = labelBoldStyle, HorizontalOptions = LayoutOptions.EndAndExpand };
            orderStatus.SetBinding(Label.TextProperty, "OrderStatus");
            itemsGrid.Children.Add(orderStatus, 1, 0);

            var itemsStack = new StackLayout { VerticalOptions = LayoutOptions.CenterAndExpand };

            orderDetailItems = new SfListView
            {
                AllowSwiping = true,
                ItemSize = 60,
                SwipeOffset = 160,
                AutoFitMode = AutoFitMode.Height
            };
            orderDetailItems.ItemTapped += OrderDetailItems_ItemTapped;
            orderDetailItems.SetBinding(SfListView.ItemsSourceProperty, "OrderDetailList");

            var headerLoader = new OrderDetailHeaderTemplate { root = this };
            var headerTemplate = new DataTemplate(headerLoader.LoadDataTemplate);
            headerLoader.parentValues = new object[] { headerTemplate, orderDetailItems, itemsStack, itemsGrid, standardLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems.HeaderTemplate = headerTemplate;

            var itemLoader = new OrderDetailItemTemplate { root = this };
            var itemTemplate = new DataTemplate(itemLoader.LoadDataTemplate);
            itemLoader.parentValues = new object[] { itemTemplate, orderDetailItems, itemsStack, itemsGrid, standardLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems.ItemTemplate = itemTemplate;

            var rightSwipeLoader = new OrderDetailRightSwipeTemplate { root = this };
            RightSwipeTemplate = new DataTemplate(rightSwipeLoader.LoadDataTemplate);
            rightSwipeLoader.parentValues = new object[] { RightSwipeTemplate, orderDetailItems, itemsStack, itemsGrid, standardLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems.RightSwipeTemplate = RightSwipeTemplate;

            itemsStack.Children.Add(orderDetailItems);
            itemsGrid.Children.Add(itemsStack, 0, 2, 1, 2);
            standardLayout.Children.Add(itemsGrid);
            contentStack.Children.Add(standardLayout);

            // Custom layout
            var customLayout = new StackLayout();
            customLayout.SetBinding(VisualElement.IsVisibleProperty, "IsVisionCustom");

            var customHeaderGrid = new Grid
            {
                Padding = new Thickness(5, 5, 5, 5),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(150) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            var customPurchaseOrderCaption = new Label
            {
                Text = "Purchase Order:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            customHeaderGrid.Children.Add(customPurchaseOrderCaption, 0, 0);

            var customPurchaseOrderNo = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            customPurchaseOrderNo.SetBinding(Label.TextProperty, "PurchaseOrderNo");
            customHeaderGrid.Children.Add(customPurchaseOrderNo, 1, 0);

            var referenceCaption = new Label { Text = "Reference:", Style = labelBoldStyle };
            referenceCaption.SetBinding(VisualElement.IsVisibleProperty, "IsCyreBex");
            referenceCaption.HorizontalOptions = LayoutOptions.StartAndExpand;
            customHeaderGrid.Children.Add(referenceCaption, 0, 1);

            lblReference = new Label();
            lblReference.SetBinding(Label.TextProperty, "OrderInternalNote");
            lblReference.SetBinding(VisualElement.IsVisibleProperty, "IsCyreBex");
            lblReference.HorizontalOptions = LayoutOptions.StartAndExpand;
            customHeaderGrid.Children.Add(lblReference, 1, 1);

            customLayout.Children.Add(customHeaderGrid);

            var customNoPoButtonsGrid = new Grid
            {
                Padding = new Thickness(0, 5, 0, 0),
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(70) }
                }
            };
            customNoPoButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, "SelectedPurchaseOrder.IsNoPO");

            var customAdditionalInfoButton = new Button { Text = "Additional Info", FontSize = smallFontSize };
            customAdditionalInfoButton.SetBinding(Button.CommandProperty, "EditCommand");
            customNoPoButtonsGrid.Children.Add(customAdditionalInfoButton, 0, 0);

            var customLocationButton = new Button { FontSize = smallFontSize };
            customLocationButton.SetBinding(Button.TextProperty, "Location");
            customLocationButton.SetBinding(Button.CommandProperty, "LocationCommand");
            customNoPoButtonsGrid.Children.Add(customLocationButton, 1, 0);

            var customSelectProductButton = new Button { Text = "Select Product", FontSize = smallFontSize };
            customSelectProductButton.SetBinding(Button.CommandProperty, "SelectProductCommand");
            customNoPoButtonsGrid.Children.Add(customSelectProductButton, 2, 0);

            customLayout.Children.Add(customNoPoButtonsGrid);

            var customPoButtonsGrid = new Grid
            {
                Padding = new Thickness(0, 5, 0, 0),
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(70) }
                }
            };
            customPoButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("SelectedPurchaseOrder.IsNoPO", converter: notConverter));

            var customPoAdditionalInfoButton = new Button { Text = "Additional Info" };
            customPoAdditionalInfoButton.SetBinding(Button.CommandProperty, "EditCommand");
            customPoButtonsGrid.Children.Add(customPoAdditionalInfoButton, 0, 0);

            var customPoLocationButton = new Button();
            customPoLocationButton.SetBinding(Button.TextProperty, "Location");
            customPoLocationButton.SetBinding(Button.CommandProperty, "LocationCommand");
            customPoButtonsGrid.Children.Add(customPoLocationButton, 1, 0);

            customLayout.Children.Add(customPoButtonsGrid);

            var customItemsGrid = new Grid
            {
                Padding = new Thickness(5, 5, 5, 5),
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(20) },
                    new RowDefinition { Height = GridLength.Star }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            var customItemsCaption = new Label
            {
                Text = "List Of Items:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            customItemsGrid.Children.Add(customItemsCaption, 0, 0);

            var customOrderStatus = new Label { Style = labelBoldStyle, HorizontalOptions = LayoutOptions.EndAndExpand };
            customOrderStatus.SetBinding(Label.TextProperty, "OrderStatus");
            customItemsGrid.Children.Add(customOrderStatus, 1, 0);

            var customItemsStack = new StackLayout { VerticalOptions = LayoutOptions.CenterAndExpand };

            orderDetailItems2 = new SfListView
            {
                AllowSwiping = true,
                ItemSize = 60,
                SwipeOffset = 250,
                AutoFitMode = AutoFitMode.DynamicHeight
            };
            orderDetailItems2.ItemTapped += OrderDetailItems_ItemTapped;
            orderDetailItems2.SetBinding(SfListView.ItemsSourceProperty, "OrderDetailList");

            var customHeaderLoader = new CustomOrderDetailHeaderTemplate { root = this };
            var customHeaderTemplate = new DataTemplate(customHeaderLoader.LoadDataTemplate);
            customHeaderLoader.parentValues = new object[] { customHeaderTemplate, orderDetailItems2, customItemsStack, customItemsGrid, customLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems2.HeaderTemplate = customHeaderTemplate;

            var customItemLoader = new CustomOrderDetailItemTemplate { root = this };
            var customItemTemplate = new DataTemplate(customItemLoader.LoadDataTemplate);
            customItemLoader.parentValues = new object[] { customItemTemplate, orderDetailItems2, customItemsStack, customItemsGrid, customLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems2.ItemTemplate = customItemTemplate;

            var customRightSwipeLoader = new CustomOrderDetailRightSwipeTemplate { root = this };
            var customRightSwipeTemplate = new DataTemplate(customRightSwipeLoader.LoadDataTemplate);
            customRightSwipeLoader.parentValues = new object[] { customRightSwipeTemplate, orderDetailItems2, customItemsStack, customItemsGrid, customLayout, contentStack, scrollView, popupGrid, popupOrderDetails, rootGrid, this };
            orderDetailItems2.RightSwipeTemplate = customRightSwipeTemplate;

            customItemsStack.Children.Add(orderDetailItems2);
            customItemsGrid.Children.Add(customItemsStack, 0, 2, 1, 2);
            customLayout.Children.Add(customItemsGrid);
            contentStack.Children.Add(customLayout);

            scrollView.Content = contentStack;
            popupGrid.Children.Add(scrollView);
            popupOrderDetails.Content = popupGrid;

            rootGrid.Children.Add(popupOrderDetails);
            rootGrid.Children.Add(new Controls.Loading());
            Content = rootGrid;
        }
    }
}
