/*
 * Builds the sub-operation scan page in code, binding controls to view-model properties by path.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Forms;
using Label = Xamarin.Forms.Label;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class SubOpPage : BaseScannerPage
	{
		/// <summary>
		/// Resources must be assigned first, because the picker's binding looks up "notConvert"
		/// from them.
		/// </summary>
		private void InitializeComponent()
		{
			Resources = new ResourceDictionary
			{
				{"indexToColorConverter", new IndexToColorConverter()},
				{"notConvert", new NotConverter()}
			};
			this.SetBinding(TitleProperty, "TitleLabel");

			// Create header popup
			popup = new Syncfusion.XForms.PopupLayout.SfPopupLayout();
			popup.StaysOpen = true;
			popup.SetBinding(Syncfusion.XForms.PopupLayout.SfPopupLayout.IsOpenProperty, "IsPopup");
			var headerPopupView = new Syncfusion.XForms.PopupLayout.PopupView
			{
				ShowFooter = false,
				PopupStyle = new Syncfusion.XForms.PopupLayout.PopupStyle
				{
					HeaderBackgroundColor =
						(Color) Application.Current.Resources["NavigationBarBackgroundColor"],
					HeaderFontAttribute = FontAttributes.Bold,
					HeaderTextAlignment = TextAlignment.Center,
					HeaderTextColor =
						(Color) Application.Current.Resources["NavigationBarTextColor"]
				}
			};
			headerPopupView.SetBinding(HeightRequestProperty, "PopupHeight");
			headerPopupView.SetBinding(Syncfusion.XForms.PopupLayout.PopupView.HeaderTitleProperty, "PopupTitle");

			popup.PopupView = headerPopupView;

			var stackLayout = new StackLayout
			{
				VerticalOptions = LayoutOptions.FillAndExpand,
				HorizontalOptions = LayoutOptions.FillAndExpand
			};
			var innerStackLayout = new StackLayout();
			innerStackLayout.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");
			innerStackLayout.VerticalOptions = LayoutOptions.Start;
			innerStackLayout.Spacing = 8;

			var outerGrid = new Grid
			{
				VerticalOptions = LayoutOptions.Start
			};
			outerGrid.RowDefinitions.Add(new RowDefinition{Height = 100});

			var subOpButton = new Button();
			subOpButton.SetBinding(Button.TextProperty, "NewSubOpLabel");
			subOpButton.SetBinding(IsVisibleProperty, "IsStartedSubOp");
			subOpButton.SetBinding(Button.CommandProperty, "NewSubOpCommand");
			subOpButton.SetValue(Grid.RowProperty,0);
			subOpButton.SetValue(Grid.ColumnProperty,0);
			outerGrid.Children.Add(subOpButton);
			btnNewSubOp = subOpButton;

			var batchButton = new Button();
			batchButton.SetBinding(Button.TextProperty, "BatchButtonText");
			batchButton.SetBinding(IsVisibleProperty, "IsStartedSubOp");
			batchButton.SetBinding(Button.CommandProperty, "SelectBatchCommand");
			batchButton.SetBinding(BackgroundColorProperty, "SelectBatchColour");
			batchButton.SetValue(Grid.RowProperty,0);
			batchButton.SetValue(Grid.ColumnProperty,1);
			outerGrid.Children.Add(batchButton);
			btnBatch = batchButton;

			var productBatchButton = new Button();
			productBatchButton.SetBinding(Button.TextProperty, "ProductBatchButtonText");
			productBatchButton.SetBinding(IsVisibleProperty, "IsStartedSubOp");
			productBatchButton.SetBinding(Button.CommandProperty, "BatchProductSelectCommand");
			productBatchButton.SetValue(Grid.RowProperty,0);
			productBatchButton.SetValue(Grid.ColumnProperty,2);
			outerGrid.Children.Add(productBatchButton);
			btnProductBatch = productBatchButton;

			var itemLookupButton = new Button {Text = "Item Lookup"};
			itemLookupButton.SetBinding(IsVisibleProperty, "IsStartedSubOp");
			itemLookupButton.SetBinding(Button.CommandProperty, "ItemLookupCommand");
			itemLookupButton.SetValue(Grid.RowProperty,0);
			itemLookupButton.SetValue(Grid.ColumnProperty,3);
			outerGrid.Children.Add(itemLookupButton);
			btnItemLookup = itemLookupButton;

			innerStackLayout.Children.Add(outerGrid);


			var nestedGrid = new Grid
			{
				VerticalOptions = LayoutOptions.Start,
			};
			nestedGrid.ColumnDefinitions.Add(new ColumnDefinition
				{
					Width = 90
				}
			);

			nestedGrid.ColumnDefinitions.Add(new ColumnDefinition
			{
				Width = GridLength.Star
			});

			var productTypeLabel = new Label
			{
				Style = (Style) Application.Current.Resources["LabelBoldStyle"]
			};
			productTypeLabel.SetBinding(Label.TextProperty, "ProductTypeLabel");
			productTypeLabel.SetValue(Grid.ColumnProperty, 0);
			nestedGrid.Children.Add(productTypeLabel);

			var productTypePicker = new Picker();
			productTypePicker.SetBinding(IsEnabledProperty, new Binding() {Path = "IsStartedSubOp", Converter = Resources["notConvert"] as IValueConverter });
			productTypePicker.SetBinding(Picker.ItemsSourceProperty, "ProductTypeList");
			productTypePicker.SetBinding(Picker.SelectedItemProperty, "SelectedProductType");
			productTypePicker.ItemDisplayBinding = new Binding() { Path = "ProductTypeDescription" };
			productTypePicker.SetValue(Grid.ColumnProperty, 1);
			nestedGrid.Children.Add(productTypePicker);
			pkrProductType = productTypePicker;
			innerStackLayout.Children.Add(nestedGrid);


			var verticalGrid = new Grid
			{
				VerticalOptions = LayoutOptions.Start
			};

			verticalGrid.ColumnDefinitions.Add(new ColumnDefinition
				{
					Width = GridLength.Star
				}
			);

			verticalGrid.ColumnDefinitions.Add(new ColumnDefinition
				{
					Width = 80
				}
			);

			var entryEANCode = new Entry()
			{
				VerticalOptions = LayoutOptions.Center,
				Placeholder = "Enter Carton Barcode",
				Keyboard = Keyboard.Numeric,
				HorizontalOptions = LayoutOptions.Fill,
			};
			txtEANCode = entryEANCode;
			entryEANCode.SetBinding(Entry.TextProperty, "EnteredProductCode");
			entryEANCode.SetBinding(Entry.ReturnCommandProperty, "BarcodeEnteredCommand");
			entryEANCode.SetBinding(Entry.ReturnCommandParameterProperty, new Binding() { Source = txtEANCode, Path = "Text" });


			var _sfINputLayout = new Syncfusion.XForms.TextInputLayout.SfTextInputLayout()
			{
				VerticalOptions = LayoutOptions.StartAndExpand,
				ContainerType = Syncfusion.XForms.TextInputLayout.ContainerType.Filled,
				Hint="Carton Barcode",
				HelperText = "Scan/Enter Carton Barcode.",
				InputView = entryEANCode,
			};
			_sfINputLayout.SetValue(Grid.ColumnProperty, 0);
			verticalGrid.Children.Add(_sfINputLayout);


			var serialButton = new Button();
			serialButton.Text = "Serial";
			serialButton.SetBinding(Button.CommandProperty, "SerialCommand");
			serialButton.VerticalOptions = LayoutOptions.Center;
			serialButton.SetValue(Grid.ColumnProperty,1);
			verticalGrid.Children.Add(serialButton);

			innerStackLayout.Children.Add(verticalGrid);

			var totalScannedProducts = new Label()
			{
				VerticalOptions = LayoutOptions.StartAndExpand,
				HorizontalOptions = LayoutOptions.EndAndExpand
			};
			totalScannedProducts.SetBinding(Label.TextProperty,
				new Binding
				{
					StringFormat = "Total: {0}", Path = "TotalScannedProduct"
				});
			innerStackLayout.Children.Add(totalScannedProducts);

			stackLayout.Children.Add(innerStackLayout);

			var nestedStackLayout = new StackLayout()
			{
				VerticalOptions = LayoutOptions.CenterAndExpand
			};

			lvItems = new Syncfusion.ListView.XForms.SfListView()
			{
				AllowSwiping = false,
				ItemSize = 60,
				AutoFitMode = Syncfusion.ListView.XForms.AutoFitMode.Height
			};

			lvItems.SetBinding(Syncfusion.ListView.XForms.SfListView.ItemsSourceProperty, "SubOperationList");

			lvItems.HeaderTemplate = new DataTemplate(() =>
			{
				var mainGrid = new Grid()
				{
					BackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"],
				};

				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(50) }); //0
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(250) }); //1
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(250) }); //2
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(25) }); //3
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(100) });
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(100) });
				mainGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(100) });

				Label labelTextProduct = new Label()
				{
					FontSize = 16 ,
					FontAttributes = FontAttributes.Bold,
					TextColor = (Color)Application.Current.Resources["NavigationBarTextColor"],
				};

				labelTextProduct.Text = Language.LanguageResource.header_product;

				mainGrid.Children.Add(labelTextProduct,1,0);
				Grid.SetColumnSpan(labelTextProduct, 2);

				Label labelTextQuantity = new Label()
				{

					FontSize = 16 ,
					FontAttributes = FontAttributes.Bold,
					TextColor = (Color)Application.Current.Resources["NavigationBarTextColor"],
				};

				labelTextQuantity.Text = Language.LanguageResource.label_quantity;

				mainGrid.Children.Add(labelTextQuantity, 3, 0);

				Label labelQty = new Label()
				{
					Text = Language.LanguageResource.header_quantity,
					FontAttributes = FontAttributes.Bold,
					FontSize = 16,
					TextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
				};
				mainGrid.Children.Add(labelQty, 5, 0);

				Label labelDelPost = new Label()
				{
					Text = Language.LanguageResource.header_del_post,
					FontAttributes = FontAttributes.Bold,
					FontSize = 16 ,
					TextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
				};
				mainGrid.Children.Add(labelDelPost, 6, 0);

				Label labelSerials = new Label()
				{
					Text = Language.LanguageResource.header_serials,
					FontAttributes = FontAttributes.Bold,
					FontSize = 16 ,
					TextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
				};
				mainGrid.Children.Add(labelSerials, 7, 0);

				return mainGrid;
			});

			lvItems.ItemTemplate = new DataTemplate(() =>
			{
				var receiveImage = new global::Xamarin.Forms.Image()
				{
					Source = "done.png",
					WidthRequest = new GridLength(16).Value,
					HeightRequest = new GridLength(16).Value,
					VerticalOptions = LayoutOptions.Center,
					HorizontalOptions = LayoutOptions.Center
				};
				receiveImage.SetBinding(global::Xamarin.Forms.Image.SourceProperty, "ReceiveImageSource");

				var quantityImage = new global::Xamarin.Forms.Image()
				{
					Source = "minus.png",
					WidthRequest = new GridLength(16).Value,
					HeightRequest = new GridLength(16).Value,
					VerticalOptions = LayoutOptions.Center,
					HorizontalOptions = LayoutOptions.Center
				};


				quantityImage.SetBinding(global::Xamarin.Forms.Image.SourceProperty, "QuantityImageSource");

				var lblProductCode = new global::Xamarin.Forms.Label()
				{
					FontSize = 16,
					TextColor = Color.DarkSlateGray
				};
				lblProductCode.SetBinding(global::Xamarin.Forms.Label.TextProperty, "ProductCode");

				var lblProductName = new global::Xamarin.Forms.Label()
				{
					FontSize = 16,
					TextColor = Color.DarkSlateGray
				};
				lblProductName.SetBinding(global::Xamarin.Forms.Label.TextProperty, "ProductName");

				var lblQuantity = new global::Xamarin.Forms.Label()
				{
					FontSize = 16,
					VerticalOptions = LayoutOptions.CenterAndExpand,
					HorizontalOptions = LayoutOptions.CenterAndExpand,
					TextColor = Color.DarkSlateGray
				};
				lblQuantity.SetBinding(global::Xamarin.Forms.Label.TextProperty, "QtyPickedFormat");

				var grdQuantity = new Grid
				{
					BackgroundColor = Color.White,
				};

				grdQuantity.RowDefinitions.Add(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
				grdQuantity.RowDefinitions.Add(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });

				grdQuantity.Children.Add(lblQuantity, 0, 0);
				grdQuantity.Children.Add(quantityImage, 0, 1);

				var barcodeLabel = new global::Xamarin.Forms.Label()
				{
					FontSize = 16,
					TextColor = Color.DarkSlateGray,
					VerticalOptions = LayoutOptions.CenterAndExpand,
					HorizontalOptions = LayoutOptions.CenterAndExpand
				};
				barcodeLabel.SetBinding(global::Xamarin.Forms.Label.TextProperty, "UOM");

				var barcodeImageView = new global::Xamarin.Forms.Image();
				barcodeImageView.SetBinding(global::Xamarin.Forms.Image.SourceProperty, "BarcodeImage");
				barcodeImageView.VerticalOptions = LayoutOptions.FillAndExpand;
				barcodeImageView.WidthRequest = 50;

				var barcodeView = new Grid();
				barcodeView.RowDefinitions.Add(new RowDefinition()
					{
						Height = new GridLength(2, GridUnitType.Star)
					}
				);
				barcodeView.RowDefinitions.Add(new RowDefinition()
					{
						Height = new GridLength(1, GridUnitType.Star)
					}
				);
				barcodeView.Children.Add(barcodeLabel, 0, 0);
				barcodeView.Children.Add(barcodeImageView, 0, 1);


				var grdDetails = new Grid
				{
					VerticalOptions = LayoutOptions.FillAndExpand,
					HorizontalOptions = LayoutOptions.FillAndExpand,
				};
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(50))); //0
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(250))); //1
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(250))); //2
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(25))); //3
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(100)));
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(100)));
				grdDetails.ColumnDefinitions.Add(new ColumnDefinition(new GridLength(100)));

				grdDetails.Children.Add(receiveImage, 0, 0);
				grdDetails.Children.Add(lblProductCode, 1, 0);
				grdDetails.Children.Add(lblProductName, 2, 0);
				grdDetails.Children.Add(grdQuantity, 3, 0);
				grdDetails.Children.Add(barcodeView, 5, 0);

				return new ViewCell
				{
					View = grdDetails
				};
			});

			nestedStackLayout.Children.Add(lvItems);
			stackLayout.Children.Add(nestedStackLayout);


			var subOpScrollView = new ScrollView()
			{
				BackgroundColor = Color.Transparent,
				Content = stackLayout
			};
			popup.Content = subOpScrollView;

			var pageGrid = new Grid();
			pageGrid.Children.Add(popup);
			pageGrid.Children.Add(new Controls.Loading());

			Content = pageGrid;
		}
	}
}
