/*
 * Builds the pallet build menu page in code: a popup layout hosts the menu rows and the
 * production-prep section, and its IsOpen follows IsPopup. The loading overlay is added after the
 * popup so it draws above it. The notConvert converter is added to Resources first because the
 * skip-bin grid's binding reads it by key, and the indexer throws if the key is missing. The
 * bucket list shows when GALNETRAContainer is true and the skip-bin list when it is false. The
 * popup body comes from LoadPalletPopupTemplate.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Controls;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        #region Fields

        private SfPopupLayout popup;
        private Button butNewPallet;
        private Label lblSelectedBucketDate;
        private DatePicker dtpSelectedDate;
        /// <summary>
        /// Held in fields so their header and item templates can be assigned after
        /// CreateContainerList has set their bindings.
        /// </summary>
        private SfListView bucketItems;
        private SfListView skipbinItems;

        #endregion

        /// <summary>
        /// Loading is added after the popup so it draws above the page.
        /// </summary>
        private void InitializeComponent()
        {
            Resources = new ResourceDictionary();
            Resources.Add("notConvert", new NotConverter());
            this.SetBinding(TitleProperty, "TitleLabel");

            var rootGrid = new Grid();

            popup = new SfPopupLayout();
            popup.StaysOpen = true;
            popup.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");

            var popupView = new PopupView
            {
                IsFullScreen = true,
                AutoSizeMode = AutoSizeMode.Height,
                ShowCloseButton = true,
                ShowFooter = false,
                HeaderTitle = "Pallet Info",
                PopupStyle = new PopupStyle
                {
                    HeaderBackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"],
                    HeaderFontAttribute = FontAttributes.Bold,
                    HeaderTextAlignment = TextAlignment.Center,
                    HeaderTextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
                },
                ContentTemplate = new DataTemplate(LoadPalletPopupTemplate)
            };
            popup.PopupView = popupView;

            var contentGrid = new Grid
            {
                RowSpacing = 0,
                ColumnSpacing = 0,
                Padding = new Thickness(0)
            };

            var scrollView = new ScrollView { BackgroundColor = Color.Transparent };

            var mainStack = new StackLayout { VerticalOptions = LayoutOptions.Center };

            // Build / continue pallet buttons
            var palletStack = CreateButtonRow();

            butNewPallet = CreateMenuButton("Build Pallet", "BarcodeScannerBlue64.png");
            butNewPallet.Clicked += ButNewPallet_Clicked;
            palletStack.Children.Add(butNewPallet);

            var butContinuePallet = CreateMenuButton("Continue Pallet", "ReportWithNumbersCheck64.png");
            butContinuePallet.Clicked += ButContinuePallet_Clicked;
            palletStack.Children.Add(butContinuePallet);

            mainStack.Children.Add(palletStack);

            // Re-print button
            var reprintStack = CreateButtonRow();

            var butRePrint = CreateMenuButton("Re-Print Pallet ID", "Printer64.png");
            butRePrint.SetBinding(Button.CommandProperty, "RePrintPalletCommand");
            reprintStack.Children.Add(butRePrint);

            mainStack.Children.Add(reprintStack);

            // Production preparation
            var prepStack = new StackLayout();
            prepStack.SetBinding(IsVisibleProperty, "IsProductionPrep");
            prepStack.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");

            var dateGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            dateGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(40) });
            dateGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50) });
            dateGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            lblSelectedBucketDate = new Label { Text = "Date: " };
            Grid.SetRow(lblSelectedBucketDate, 0);
            Grid.SetColumn(lblSelectedBucketDate, 0);
            dateGrid.Children.Add(lblSelectedBucketDate);

            dtpSelectedDate = new DatePicker();
            dtpSelectedDate.SetBinding(DatePicker.DateProperty, "SelectedBucketDate");
            Grid.SetRow(dtpSelectedDate, 0);
            Grid.SetColumn(dtpSelectedDate, 1);
            dateGrid.Children.Add(dtpSelectedDate);

            prepStack.Children.Add(dateGrid);

            var bucketGrid = new Grid();
            bucketGrid.SetBinding(IsVisibleProperty, "GALNETRAContainer");
            bucketGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(300) });

            bucketItems = CreateContainerList("SelectedBucket", "BucketList");
            bucketItems.HeaderTemplate = BucketHeaderTemplate;
            bucketItems.ItemTemplate = BucketItemTemplate;
            bucketGrid.Children.Add(bucketItems);

            prepStack.Children.Add(bucketGrid);

            var skipBinGrid = new Grid();
            skipBinGrid.SetBinding(IsVisibleProperty, new Binding("GALNETRAContainer", converter: (IValueConverter)Resources["notConvert"]));
            skipBinGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(350) });

            skipbinItems = CreateContainerList("SelectedSkipBin", "SkipBinList");
            skipbinItems.HeaderTemplate = CreateSkipBinHeaderTemplate();
            skipbinItems.ItemTemplate = CreateSkipBinItemTemplate();
            skipBinGrid.Children.Add(skipbinItems);

            prepStack.Children.Add(skipBinGrid);

            var okGrid = new Grid { Padding = new Thickness(0, 20, 0, 0) };
            okGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(70) });

            var butOk = new Button { Text = "OK" };
            butOk.SetBinding(Button.CommandProperty, "SelectContainerCommand");
            Grid.SetRow(butOk, 0);
            okGrid.Children.Add(butOk);

            prepStack.Children.Add(okGrid);

            mainStack.Children.Add(prepStack);

            scrollView.Content = mainStack;
            contentGrid.Children.Add(scrollView);
            popup.Content = contentGrid;

            rootGrid.Children.Add(popup);
            rootGrid.Children.Add(new Controls.Loading());

            Content = rootGrid;
        }

        private StackLayout CreateButtonRow()
        {
            // One factory backs both menu rows, so Build/Continue and Re-Print share the same
            // IsPalletBuild visibility and MyPadding bindings.
            var stack = new StackLayout
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                FlowDirection = FlowDirection.LeftToRight,
                Orientation = StackOrientation.Horizontal
            };
            stack.SetBinding(IsVisibleProperty, "IsPalletBuild");
            stack.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");
            return stack;
        }

        private Button CreateMenuButton(string text, string image)
        {
            // A 140x140 square with the image on top and zero spacing gives every menu button the
            // same tile shape.
            return new Button
            {
                Text = text,
                Image = image,
                HeightRequest = 140,
                WidthRequest = 140,
                ContentLayout = new Button.ButtonContentLayout(Button.ButtonContentLayout.ImagePosition.Top, 0)
            };
        }

        /// <summary>
        /// Bucket and skip-bin lists differ only in bound paths and templates; row 0 matches the
        /// single fixed-height row of each host grid.
        /// </summary>
        private SfListView CreateContainerList(string selectedItemPath, string itemsSourcePath)
        {
            var list = new SfListView
            {
                AllowSwiping = false,
                ItemSize = 60,
                AutoFitMode = AutoFitMode.Height
            };
            Grid.SetRow(list, 0);
            list.SetBinding(SfListView.SelectedItemProperty, selectedItemPath);
            list.SetBinding(SfListView.ItemsSourceProperty, itemsSourcePath);
            return list;
        }
    }
}
