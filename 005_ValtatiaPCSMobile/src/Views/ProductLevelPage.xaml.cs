/*
 * Builds the product level check screen in code, binding its controls to page-model properties by
 * name and wrapping the page in a popup layout that shows product details. Scans come in through
 * ScanBarcode, which runs the same command as pressing Enter in the barcode entry. Picker focus
 * loss and quantity completion call back into ProductLevelPageModel to recompute levels or
 * weights. When the binding context is set, the page gives the model its two new-level entries.
 */
using System;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Interfaces;
using Plugin.SimpleAudioPlayer;
using Syncfusion.XForms.PopupLayout;
using Syncfusion.XForms.TextInputLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductLevelPage : BaseScannerPage
    {
        /// <summary>
        /// Its IsOpen is bound to IsPopup, but the tap and button handlers below also set it
        /// directly.
        /// </summary>
        private SfPopupLayout popup;
        private Entry txtEANCode;
        private Button btnItemLookup;
        private Switch swtNoLocation;
        private Picker pckLocations;
        private StackLayout stlTempLayout;
        private Label ProductInfo;
        private TapGestureRecognizer ProductInfoTap;
        private CustomSelectAllEntry ProductQtyNew;
        private CustomSelectAllEntry ProductWeightNew;
        private Picker pckNonTraceableLocation;
        private Switch swtAllLocation;
        private Picker pckTraceableLocation;
        private Button btnClear;
        private Button btnUpdateLevel;

        public ProductLevelPage()
        {
            // The constructor builds the whole tree, so ProductQtyNew and ProductWeightNew exist
            // before any binding context arrives.
            InitializeComponent();
        }

        /// <summary>
        /// Builds everything by hand. The popup holds a scroll view over the main stack, and
        /// rootGrid lays a Loading control over the popup. ShowProductLayout swaps the blank
        /// stlTempLayout for the product details. IsHomestyle hides both location areas.
        /// ProductTraceable chooses between a single picker and a switch plus picker, and both
        /// pickers write to LevelLocation.
        /// </summary>
        private void InitializeComponent()
        {
            NotConverter notConverter = new NotConverter();
            Resources = new ResourceDictionary();
            Resources.Add("indexToColorConverter", new IndexToColorConverter());
            Resources.Add("notConvert", notConverter);
            Title = "Product Level Check";

            ResourceDictionary appResources = Application.Current.Resources;
            Style labelBoldStyle = (Style)appResources["LabelBoldStyle"];
            Style labelDividerStyle = (Style)appResources["LabelDividerStyle"];

            // Popup
            PopupView popupView = new PopupView
            {
                AutoSizeMode = AutoSizeMode.Height,
                ShowFooter = false
            };
            popupView.SetBinding(PopupView.HeaderTitleProperty, "ProductDesc");
            popupView.PopupStyle = new PopupStyle
            {
                HeaderBackgroundColor = (Color)appResources["NavigationBarBackgroundColor"],
                HeaderFontAttribute = FontAttributes.Bold,
                HeaderTextAlignment = TextAlignment.Center,
                HeaderTextColor = (Color)appResources["NavigationBarTextColor"]
            };
            popupView.ContentTemplate = new DataTemplate(LoadPopupContent);

            popup = new SfPopupLayout { StaysOpen = true };
            popup.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");
            popup.PopupView = popupView;

            // Main layout
            StackLayout mainLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            mainLayout.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");

            Label messageLabel = new Label { TextColor = Color.Red };
            messageLabel.SetBinding(Label.TextProperty, "Message");
            messageLabel.SetBinding(VisualElement.IsVisibleProperty, "ShowMessage");
            mainLayout.Children.Add(messageLabel);

            // Barcode entry
            Grid barcodeGrid = new Grid
            {
                VerticalOptions = LayoutOptions.Start,
                RowDefinitions = { new RowDefinition { Height = GridLength.Auto } },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Auto }
                }
            };

            txtEANCode = new Entry();
            txtEANCode.SetBinding(Entry.TextProperty, "EnteredProductCode");
            txtEANCode.VerticalOptions = LayoutOptions.Center;
            txtEANCode.Placeholder = "Enter Barcode/Product Code";
            txtEANCode.Keyboard = Keyboard.Text;
            txtEANCode.HorizontalOptions = LayoutOptions.Fill;
            txtEANCode.SetBinding(Entry.ReturnCommandProperty, "BarcodeEnteredCommand");
            txtEANCode.SetBinding(Entry.ReturnCommandParameterProperty, new Binding("Text", source: txtEANCode));

            SfTextInputLayout barcodeInputLayout = new SfTextInputLayout
            {
                VerticalOptions = LayoutOptions.Start,
                ContainerType = ContainerType.Filled,
                Hint = "Barcode/Product Code",
                HelperText = "Press Enter key for searching.",
                InputView = txtEANCode
            };
            barcodeGrid.Children.Add(barcodeInputLayout, 0, 0);

            btnItemLookup = new Button
            {
                Text = "Item\nLookup",
                FontSize = 15,
                VerticalOptions = LayoutOptions.CenterAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            btnItemLookup.SetBinding(Button.CommandProperty, "ItemLookupCommand");
            barcodeGrid.Children.Add(btnItemLookup, 1, 0);
            mainLayout.Children.Add(barcodeGrid);

            // Location filter
            Grid locationGrid = new Grid
            {
                VerticalOptions = LayoutOptions.Start,
                RowDefinitions = { new RowDefinition { Height = GridLength.Auto } },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Auto },
                    new ColumnDefinition { Width = new GridLength(50) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            locationGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsHomestyle", converter: notConverter));

            Label showLocationLabel = new Label
            {
                Text = "Show\nLocation:",
                VerticalOptions = LayoutOptions.FillAndExpand
            };
            locationGrid.Children.Add(showLocationLabel, 0, 0);

            swtNoLocation = new Switch();
            swtNoLocation.SetBinding(Switch.IsToggledProperty, "IsByLocation");
            locationGrid.Children.Add(swtNoLocation, 1, 0);

            pckLocations = new Picker { Title = "Select Location" };
            pckLocations.SetBinding(VisualElement.IsEnabledProperty, "IsByLocation");
            pckLocations.SetBinding(Picker.ItemsSourceProperty, "PalletLocations");
            pckLocations.ItemDisplayBinding = new Binding("PalletLocationDescription");
            pckLocations.SetBinding(Picker.SelectedItemProperty, "SelectedLocation");
            pckLocations.Unfocused += PckLocations_Unfocused;
            locationGrid.Children.Add(pckLocations, 2, 0);
            mainLayout.Children.Add(locationGrid);

            mainLayout.Children.Add(new Label { Style = labelDividerStyle });

            stlTempLayout = new StackLayout();
            stlTempLayout.SetBinding(VisualElement.IsVisibleProperty, new Binding("ShowProductLayout", converter: notConverter));
            stlTempLayout.VerticalOptions = LayoutOptions.CenterAndExpand;
            stlTempLayout.Children.Add(new Label { Text = " ", VerticalOptions = LayoutOptions.FillAndExpand });
            mainLayout.Children.Add(stlTempLayout);

            // Product details
            StackLayout productLayout = new StackLayout();
            productLayout.SetBinding(VisualElement.IsVisibleProperty, "ShowProductLayout");
            productLayout.VerticalOptions = LayoutOptions.Start;

            Grid productGrid = new Grid
            {
                Padding = new Thickness(5, 0, 5, 0),
                VerticalOptions = LayoutOptions.FillAndExpand,
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Star },
                    new RowDefinition { Height = new GridLength(30) },
                    new RowDefinition { Height = new GridLength(30) }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(120) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };

            Grid descriptionGrid = new Grid
            {
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = new GridLength(20) }
                }
            };

            Label descriptionLabel = new Label();
            descriptionLabel.SetBinding(Label.TextProperty, "ProductDesc");
            descriptionLabel.Style = labelBoldStyle;
            descriptionLabel.HorizontalOptions = LayoutOptions.StartAndExpand;
            descriptionLabel.VerticalOptions = LayoutOptions.StartAndExpand;
            Grid.SetColumn(descriptionLabel, 0);
            descriptionGrid.Children.Add(descriptionLabel);

            ProductInfo = new Label { Style = (Style)appResources["InformationLabel"] };
            Grid.SetColumn(ProductInfo, 1);
            ProductInfoTap = new TapGestureRecognizer();
            ProductInfoTap.Tapped += ProductInfoTap_Tapped;
            ProductInfo.GestureRecognizers.Add(ProductInfoTap);
            descriptionGrid.Children.Add(ProductInfo);

            Grid.SetRow(descriptionGrid, 0);
            Grid.SetColumnSpan(descriptionGrid, 2);
            productGrid.Children.Add(descriptionGrid);

            productGrid.Children.Add(new Label
            {
                Text = "Level:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            }, 0, 1);

            Label qtyLabel = new Label { HorizontalOptions = LayoutOptions.FillAndExpand };
            qtyLabel.SetBinding(Label.TextProperty, new Binding("ProductQty", stringFormat: "{0:F0}"));
            productGrid.Children.Add(qtyLabel, 1, 1);

            productGrid.Children.Add(new Label
            {
                Text = "Weight:",
                Style = labelBoldStyle,
                HorizontalOptions = LayoutOptions.StartAndExpand
            }, 0, 2);

            Label weightLabel = new Label { HorizontalOptions = LayoutOptions.FillAndExpand };
            weightLabel.SetBinding(Label.TextProperty, new Binding("ProductWeight", stringFormat: "{0:F3}"));
            productGrid.Children.Add(weightLabel, 1, 2);
            productLayout.Children.Add(productGrid);

            productLayout.Children.Add(new Label { Style = labelDividerStyle });

            // New level entry
            Grid newLevelGrid = new Grid { Padding = new Thickness(5, 0, 5, 0) };
            newLevelGrid.SetBinding(VisualElement.IsVisibleProperty, "ChangeProductLevel");
            newLevelGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newLevelGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newLevelGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newLevelGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(120) });
            newLevelGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            newLevelGrid.Children.Add(new Label
            {
                Text = "New Level:",
                Style = labelBoldStyle,
                TextColor = Color.Red,
                HorizontalOptions = LayoutOptions.StartAndExpand
            }, 0, 0);

            ProductQtyNew = new CustomSelectAllEntry();
            ProductQtyNew.SetBinding(Entry.TextProperty, new Binding("ProductQtyNew", stringFormat: "{0:F0}"));
            ProductQtyNew.SetBinding(VisualElement.IsEnabledProperty, "EnableManualQtyEntry");
            ProductQtyNew.HorizontalOptions = LayoutOptions.FillAndExpand;
            ProductQtyNew.Keyboard = Keyboard.Numeric;
            ProductQtyNew.Completed += ProductQtyNew_Completed;
            newLevelGrid.Children.Add(ProductQtyNew, 1, 0);

            newLevelGrid.Children.Add(new Label
            {
                Text = "New Weight:",
                Style = labelBoldStyle,
                TextColor = Color.Red,
                HorizontalOptions = LayoutOptions.StartAndExpand
            }, 0, 1);

            ProductWeightNew = new CustomSelectAllEntry();
            ProductWeightNew.SetBinding(Entry.TextProperty, "ProductWeightNew");
            ProductWeightNew.SetBinding(VisualElement.IsEnabledProperty, "EnableManualWgtEntry");
            ProductWeightNew.HorizontalOptions = LayoutOptions.FillAndExpand;
            ProductWeightNew.Keyboard = Keyboard.Numeric;
            newLevelGrid.Children.Add(ProductWeightNew, 1, 1);

            // Level location
            Grid levelLocationGrid = new Grid();
            Grid.SetRow(levelLocationGrid, 2);
            Grid.SetColumnSpan(levelLocationGrid, 2);
            levelLocationGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsHomestyle", converter: notConverter));

            Grid nonTraceableGrid = new Grid
            {
                RowDefinitions = { new RowDefinition { Height = GridLength.Auto } },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(120) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            nonTraceableGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("ProductTraceable", converter: notConverter));

            nonTraceableGrid.Children.Add(new Label
            {
                Text = "Level Location:",
                Style = labelBoldStyle,
                TextColor = Color.Red,
                HorizontalOptions = LayoutOptions.StartAndExpand
            }, 0, 0);

            pckNonTraceableLocation = new Picker { Title = "Select Location" };
            pckNonTraceableLocation.SetBinding(Picker.ItemsSourceProperty, "PalletLocations");
            pckNonTraceableLocation.ItemDisplayBinding = new Binding("PalletLocationDescription");
            pckNonTraceableLocation.SetBinding(Picker.SelectedItemProperty, "LevelLocation");
            pckNonTraceableLocation.Unfocused += pckNonTraceableLocation_Unfocused;
            nonTraceableGrid.Children.Add(pckNonTraceableLocation, 1, 0);
            levelLocationGrid.Children.Add(nonTraceableGrid);

            Grid traceableGrid = new Grid
            {
                RowDefinitions = { new RowDefinition { Height = GridLength.Auto } },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Auto },
                    new ColumnDefinition { Width = new GridLength(50) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            traceableGrid.SetBinding(VisualElement.IsVisibleProperty, "ProductTraceable");

            traceableGrid.Children.Add(new Label
            {
                Text = "Location or All:",
                Style = labelBoldStyle,
                TextColor = Color.Red,
                HorizontalOptions = LayoutOptions.StartAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand
            }, 0, 0);

            swtAllLocation = new Switch();
            swtAllLocation.SetBinding(Switch.IsToggledProperty, "AllLocation");
            traceableGrid.Children.Add(swtAllLocation, 1, 0);

            pckTraceableLocation = new Picker { Title = "Select Location" };
            pckTraceableLocation.SetBinding(VisualElement.IsEnabledProperty, new Binding("AllLocation", converter: notConverter));
            pckTraceableLocation.SetBinding(Picker.ItemsSourceProperty, "PalletLocations");
            pckTraceableLocation.ItemDisplayBinding = new Binding("PalletLocationDescription");
            pckTraceableLocation.SetBinding(Picker.SelectedItemProperty, "LevelLocation");
            pckTraceableLocation.Unfocused += pckTraceableLocation_Unfocused;
            traceableGrid.Children.Add(pckTraceableLocation, 2, 0);
            levelLocationGrid.Children.Add(traceableGrid);

            newLevelGrid.Children.Add(levelLocationGrid);
            productLayout.Children.Add(newLevelGrid);
            mainLayout.Children.Add(productLayout);

            // Buttons
            Grid buttonGrid = new Grid { VerticalOptions = LayoutOptions.EndAndExpand };
            buttonGrid.SetBinding(VisualElement.IsVisibleProperty, "ChangeProductLevel");

            btnClear = new Button
            {
                Text = "Clear",
                VerticalOptions = LayoutOptions.End,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            btnClear.SetBinding(Button.CommandProperty, "ClearCommand");
            buttonGrid.Children.Add(btnClear, 0, 0);

            btnUpdateLevel = new Button { Text = "Update Level" };
            btnUpdateLevel.SetBinding(VisualElement.IsVisibleProperty, "ShowProductLayout");
            btnUpdateLevel.VerticalOptions = LayoutOptions.End;
            btnUpdateLevel.HorizontalOptions = LayoutOptions.FillAndExpand;
            btnUpdateLevel.SetBinding(Button.CommandProperty, "UpdateLevelCommand");
            buttonGrid.Children.Add(btnUpdateLevel, 1, 0);
            mainLayout.Children.Add(buttonGrid);

            ScrollView scrollView = new ScrollView
            {
                BackgroundColor = Color.Transparent,
                Content = mainLayout
            };

            Grid contentGrid = new Grid
            {
                RowSpacing = 0,
                ColumnSpacing = 0,
                Padding = new Thickness(0)
            };
            contentGrid.Children.Add(scrollView);
            popup.Content = contentGrid;

            Grid rootGrid = new Grid
            {
                RowSpacing = 0,
                ColumnSpacing = 0,
                Padding = new Thickness(0)
            };
            rootGrid.Children.Add(popup);
            rootGrid.Children.Add(new Controls.Loading());

            Content = rootGrid;
        }

        #region GestureRecognizer

        /// <summary>
        /// With StaysOpen set, taps outside the popup do not close it; the Done button does.
        /// </summary>
        private void ProductInfoTap_Tapped(object sender, EventArgs e)
        {
            popup.IsOpen = true;
        }

        /// <summary>
        /// When the filter picker loses focus, the model reloads the shown level for the chosen
        /// location.
        /// </summary>
        private void PckLocations_Unfocused(object sender, FocusEventArgs e)
        {
            ProductLevelPageModel viewModel = this.BindingContext as ProductLevelPageModel;
            viewModel.ChangeLevelByLocation();
        }

        /// <summary>
        /// Both level-location pickers bind LevelLocation, so the traceable and non-traceable paths
        /// lead to the same recompute.
        /// </summary>
        private void pckNonTraceableLocation_Unfocused(object sender, FocusEventArgs e)
        {
            ProductLevelPageModel viewModel = this.BindingContext as ProductLevelPageModel;
            viewModel.ChangeNewLevelByLocation();
        }

        private void pckTraceableLocation_Unfocused(object sender, FocusEventArgs e)
        {
            ProductLevelPageModel viewModel = this.BindingContext as ProductLevelPageModel;
            viewModel.ChangeNewLevelByLocation();
        }

        private void ProductQty_Completed(object sender, EventArgs e)
        {
            // Goes through the same UpdateLevelCommand that the Update Level button runs.
            UpdateProductLevelCheckCommand();
        }

        private void ProductWgt_Completed(object sender, EventArgs e)
        {
            UpdateProductLevelCheckCommand();
        }

        private void ProductQtyNew_Completed(object sender, EventArgs e)
        {
            if (this.BindingContext is ProductLevelPageModel viewModel)
            {
                // A new quantity recomputes the weight of a fixed-weight product.
                viewModel.ReCalculateWeight();
            }
        }

        #endregion

        #region ToolBarItems

        /// <summary>
        /// Opens the same product-details popup as the info label tap.
        /// </summary>
        private void AddManual_Activate(object sender, EventArgs e)
        {
            popup.IsOpen = true;
        }

        private void ManualbtCancel_Clicked(object sender, EventArgs e)
        {
            popup.IsOpen = false;
        }

        private void ButDone_Clicked(object sender, EventArgs e)
        {
            popup.IsOpen = false;
        }

        /// <summary>
        /// Does nothing when the binding context is not a ProductLevelPageModel.
        /// </summary>
        public void ScanBarcode(string barcode)
        {
            if (this.BindingContext is ProductLevelPageModel viewModel)
            {
                // Putting the scanned code into EnteredProductCode first means the command reads
                // the same value as a typed entry.
                viewModel.EnteredProductCode = barcode;
                viewModel.BarcodeEnteredCommand?.Execute(barcode);
            }
        }

        /// <summary>
        /// Returns false when no page model is bound.
        /// </summary>
        private bool TraceableSwitchIsToggled
        {
            get
            {
                if (this.BindingContext is ProductLevelPageModel viewModel)
                {
                    return viewModel.ProductTraceable;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Returns the model's ProductCode, or an empty string when no page model is bound.
        /// </summary>
        private string ObjectID
        {
            get
            {
                if (this.BindingContext is ProductLevelPageModel viewModel)
                {
                    return viewModel.ProductCode;
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// Runs the command with a null parameter, as the Update Level button does.
        /// </summary>
        private void UpdateProductLevelCheckCommand()
        {
            ProductLevelPageModel viewModel = this.BindingContext as ProductLevelPageModel;
            // Relies on the binding context being a ProductLevelPageModel.
            viewModel.UpdateLevelCommand?.Execute(null);
        }

        /// <summary>
        /// The page model focuses the new-level entries after a scan.
        /// </summary>
        protected override void OnBindingContextChanged()
        {
            base.OnBindingContextChanged();
            if (this.BindingContext is ProductLevelPageModel viewModel)
            {
                // This runs on every context change, so each new model gets the same entry
                // instances the page created.
                viewModel.NewQtyEntry = ProductQtyNew;
                viewModel.NewWgtEntry = ProductWeightNew;
            }
        }

        /// <summary>
        /// The popup shows the scanned product's supplier, size, unit and prices.
        /// </summary>
        private object LoadPopupContent()
        {
            Style labelBoldStyle = (Style)Application.Current.Resources["LabelBoldStyle"];
            Grid infoGrid = new Grid
            {
                Padding = new Thickness(5, 0, 5, 5),
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(120) },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };
            // Each row holds a label text, a binding path and a string format; a null format
            // leaves the bound value unformatted. For example, a ProductCost of 12.5 shows as
            // "$12.50".
            string[,] astrRows = { { "Supplier:", "SupplierName", null }, { "Size:", "ProductSize", null }, { "Unit of Measure:", "UnitOfMeasure", null },
                { "Cost Ex:", "ProductCost", "${0:F2}" }, { "Price Inc:", "ProductPrice", "${0:F2}" } };
            // GetLength(0) gives the five rows. Each pass adds an Auto row, puts the label in
            // column 0 and the bound value in column 1.
            for (int intRow = 0; intRow < astrRows.GetLength(0); intRow++)
            {
                infoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                infoGrid.Children.Add(new Label { Text = astrRows[intRow, 0], Style = labelBoldStyle, HorizontalOptions = LayoutOptions.StartAndExpand }, 0, intRow);
                Label valueLabel = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
                valueLabel.SetBinding(Label.TextProperty, new Binding(astrRows[intRow, 1], stringFormat: astrRows[intRow, 2]));
                infoGrid.Children.Add(valueLabel, 1, intRow);
            }

            Button butDone = new Button { Text = "Done" };
            // Done shares ButDone_Clicked, which closes the popup.
            butDone.Clicked += ButDone_Clicked;
            Grid buttonGrid = new Grid { Padding = new Thickness(5, 10, 5, 5), RowDefinitions = { new RowDefinition { Height = new GridLength(70) } } };
            buttonGrid.Children.Add(butDone, 0, 0);

            // The DataTemplate calls this method to build the popup body, so each call creates
            // fresh controls that bind to the popup's context.
            return new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                Children = { infoGrid, buttonGrid }
            };
        }

        #endregion

    }
}
