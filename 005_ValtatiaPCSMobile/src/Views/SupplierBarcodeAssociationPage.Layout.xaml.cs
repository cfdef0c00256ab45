/*
 * Builds the supplier barcode association page in code and the list templates it uses.
 * InitializeComponent creates the product search list and a modal holding the manual and camera
 * entry panels, the barcode list and the footer buttons, and stores the controls in the private
 * fields. The setup and event handlers in the other parts of the class read those fields. The
 * header and row templates are factories that run later, when the list realises them, and they
 * resolve styles through FindStaticResource, which checks page resources before application
 * resources.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Modals;
using Newtonsoft.Json;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
        private DataTemplate CreateHeaderTemplate()
        {
            // The factory runs each time the list needs a header, so every header gets its own
            // grid and labels.
            return new DataTemplate(() =>
            {
                // Three equal star columns match the three columns of CreateBarcodeItemTemplate,
                // so each caption sits above its data column.
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                var barcodeLabel = new Label { Text = "Barcode" };
                // Only the column is set, so every caption stays in row 0, the grid's single Auto
                // row.
                ApplyHeaderLabelLayout(barcodeLabel, 0);
                headerGrid.Children.Add(barcodeLabel);

                var supplierLabel = new Label { Text = "Supplier" };
                ApplyHeaderLabelLayout(supplierLabel, 1);
                headerGrid.Children.Add(supplierLabel);

                var productCodeLabel = new Label();
                // The third caption is bound rather than fixed, so it follows the header's binding
                // context and shows the current product code.
                productCodeLabel.SetBinding(Label.TextProperty, new Binding("ProductCodeText"));
                ApplyHeaderLabelLayout(productCodeLabel, 2);
                headerGrid.Children.Add(productCodeLabel);

                return headerGrid;
            });
        }

        private void ApplyHeaderLabelLayout(Label label, int column)
        {
            // The style is looked up through the page first, so a page-level LabelBoldStyle would
            // win over the application one.
            label.Style = (Style)FindStaticResource("LabelBoldStyle");
            // The font size set here is assigned after the style, so it takes precedence over any
            // font size in that style.
            label.FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label));
            label.VerticalTextAlignment = TextAlignment.Center;
            Grid.SetColumn(label, column);
        }

        /// <summary>
        /// Looks in the page's own resources first, so a page-level entry overrides the
        /// application-wide one with the same key. If neither has the key, the application
        /// dictionary indexer throws rather than returning null.
        /// </summary>
        private object FindStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;

            return Application.Current.Resources[key];
        }

        /// <summary>
        /// Each field is assigned once by InitializeComponent. The constructors, setup and handlers
        /// use them afterwards, so InitializeComponent must run before any of that code.
        /// </summary>
        private SearchBar searchBar;
        private SfListView lvItems;
        private SfListView productBarcodeList;
        private Entry txtBarcode;
        private Entry txtBarcodeCamera;
        private Entry eSearchSupplier;
        private Entry eSearchSupplierCamera;
        private Button btnAddBarcode;
        private Button butCancel;

        /// <summary>
        /// A row of the product's barcodes, in the header's three columns: barcode, supplier and
        /// the supplier's product code.
        /// </summary>
        private DataTemplate CreateBarcodeItemTemplate()
        {
            return new DataTemplate(() =>
            {
                // The padding equals the header's, so the row columns start at the same horizontal
                // offsets as the header captions.
                var rowGrid = new Grid { Padding = new Thickness(5, 0, 5, 10) };
                rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // The array index is the column index. Index 0 is the barcode, 1 the supplier and
                // 2 the supplier code, matching the header order Barcode, Supplier and product
                // code.
                string[] astrPaths = { "ProductAltEANBarcode", "ProductAltSupplier", "ProductAltSupplierCode" };
                for (int intColumn = 0; intColumn < astrPaths.Length; intColumn++)
                {
                    var label = new Label { VerticalTextAlignment = TextAlignment.Center };
                    label.SetBinding(Label.TextProperty, astrPaths[intColumn]);
                    // This overload places the label at column intColumn and row 0. For example,
                    // the path at index 2 lands in the third column.
                    rowGrid.Children.Add(label, intColumn, 0);
                }
                return rowGrid;
            });
        }

        /// <summary>
        /// The style comes straight from the application resources, not from FindStaticResource, so
        /// a page-level LabelBoldStyle is not used here, and a missing key throws.
        /// </summary>
        private static Label CreateCaptionLabel()
        {
            return new Label
            {
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                HorizontalOptions = LayoutOptions.StartAndExpand,
                VerticalOptions = LayoutOptions.Center
            };
        }

        /// <summary>
        /// Builds the page in code. Manual and camera panels share row 0 and are switched by the
        /// IsCameraScanDisabled and IsCameraScanEnabled bindings. Both entries bind to the same
        /// Barcode and SearchSupplier properties, so typing in one also raises the other's
        /// TextChanged handler.
        /// </summary>
        private void InitializeComponent()
        {
            Resources = new ResourceDictionary();
            Resources.Add("indexToColorConverter", new IndexToColorConverter());
            Title = "Supplier Barcode Association";

            // product search
            searchBar = new SearchBar
            {
                Placeholder = "Search Code/Description",
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            searchBar.SetBinding(SearchBar.SearchCommandProperty, "SearchCommand");
            searchBar.SetBinding(SearchBar.SearchCommandParameterProperty, new Binding("Text", source: searchBar));

            var totalLabel = new Label
            {
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                VerticalOptions = LayoutOptions.StartAndExpand,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            totalLabel.SetBinding(Label.TextProperty, "ProductList.Count", stringFormat: "Total: {0}");
            var totalPanel = new StackLayout { Padding = new Thickness(10, 0, 10, 0) };
            totalPanel.Children.Add(totalLabel);

            lvItems = new Syncfusion.ListView.XForms.SfListView
            {
                AutoFitMode = Syncfusion.ListView.XForms.AutoFitMode.Height,
                ItemSize = 60
            };
            lvItems.ItemTapped += LvItems_ItemTapped;
            lvItems.SetBinding(Syncfusion.ListView.XForms.SfListView.ItemsSourceProperty, "ProductList");

            var productPanel = new StackLayout { VerticalOptions = LayoutOptions.FillAndExpand };
            productPanel.Children.Add(searchBar);
            productPanel.Children.Add(totalPanel);
            productPanel.Children.Add(lvItems);

            var productGrid = new Grid();
            productGrid.Children.Add(productPanel);

            // popup header
            var descriptionLabel = new Label
            {
                TextColor = Color.White,
                FontAttributes = FontAttributes.Bold,
                FontSize = Device.GetNamedSize(NamedSize.Medium, typeof(Label)),
                VerticalOptions = LayoutOptions.Center,
                HorizontalTextAlignment = TextAlignment.Center
            };
            descriptionLabel.SetBinding(Label.TextProperty, "ProductDescription");
            var descriptionPanel = new StackLayout
            {
                BackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"],
                Padding = new Thickness(5, 5, 5, 5)
            };
            descriptionPanel.Children.Add(descriptionLabel);

            // manual entry
            var manualGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
            manualGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            manualGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            manualGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            manualGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 100 });
            manualGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var barcodeLabel = CreateCaptionLabel();
            barcodeLabel.Text = "Barcode:";
            manualGrid.Children.Add(barcodeLabel, 0, 0);

            txtBarcode = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Keyboard = Keyboard.Numeric,
                HorizontalOptions = LayoutOptions.StartAndExpand,
                WidthRequest = 200
            };
            txtBarcode.SetBinding(Entry.TextProperty, "Barcode");
            txtBarcode.TextChanged += TxtBarcode_TextChanged;
            manualGrid.Children.Add(txtBarcode, 1, 0);

            var productCodeLabel = CreateCaptionLabel();
            productCodeLabel.SetBinding(Label.TextProperty, "ProductCodeText", stringFormat: "{0}:");
            manualGrid.Children.Add(productCodeLabel, 0, 1);

            var supplierProductCodeEntry = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Keyboard = Keyboard.Text,
                HorizontalOptions = LayoutOptions.StartAndExpand,
                WidthRequest = 200
            };
            supplierProductCodeEntry.SetBinding(Entry.TextProperty, "SupplierProductCode");
            manualGrid.Children.Add(supplierProductCodeEntry, 1, 1);

            eSearchSupplier = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Placeholder = "Search Supplier"
            };
            eSearchSupplier.SetBinding(Entry.TextProperty, "SearchSupplier");
            eSearchSupplier.TextChanged += ESearchSupplier_TextChanged;
            eSearchSupplier.SetBinding(VisualElement.IsVisibleProperty, "IsShowSupplier");
            manualGrid.Children.Add(eSearchSupplier, 0, 2, 2, 3);

            var supplierPicker = new Picker
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Picker)),
                ItemDisplayBinding = new Binding("Display")
            };
            supplierPicker.SetBinding(Picker.ItemsSourceProperty, "FilteredSuppliers");
            supplierPicker.SetBinding(Picker.SelectedItemProperty, "Supplier");
            supplierPicker.SetBinding(VisualElement.IsVisibleProperty, "IsShowSupplier");
            manualGrid.Children.Add(supplierPicker, 0, 2, 3, 4);

            var manualPanel = new StackLayout { Orientation = StackOrientation.Vertical };
            manualPanel.SetBinding(VisualElement.IsVisibleProperty, "IsCameraScanDisabled");
            manualPanel.Children.Add(manualGrid);

            // camera entry
            var cameraGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
            cameraGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            cameraGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            cameraGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            cameraGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 100 });
            cameraGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            cameraGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

            var cameraBarcodeLabel = CreateCaptionLabel();
            cameraBarcodeLabel.Text = "Barcode:";
            cameraGrid.Children.Add(cameraBarcodeLabel, 0, 0);

            txtBarcodeCamera = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Keyboard = Keyboard.Numeric,
                HorizontalOptions = LayoutOptions.StartAndExpand,
                WidthRequest = 200
            };
            txtBarcodeCamera.SetBinding(Entry.TextProperty, "Barcode");
            txtBarcodeCamera.TextChanged += TxtBarcodeCamera_TextChanged;
            cameraGrid.Children.Add(txtBarcodeCamera, 1, 0);

            btnAddBarcode = new Button { Text = "Add" };
            btnAddBarcode.SetBinding(Button.CommandProperty, "AddProductBarcode");
            cameraGrid.Children.Add(btnAddBarcode, 2, 0);

            var cameraProductCodeLabel = CreateCaptionLabel();
            cameraProductCodeLabel.SetBinding(Label.TextProperty, "ProductCodeText", stringFormat: "{0}:");
            cameraGrid.Children.Add(cameraProductCodeLabel, 0, 1);

            var cameraSupplierProductCodeEntry = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Keyboard = Keyboard.Text,
                HorizontalOptions = LayoutOptions.StartAndExpand,
                WidthRequest = 200
            };
            cameraSupplierProductCodeEntry.SetBinding(Entry.TextProperty, "SupplierProductCode");
            cameraGrid.Children.Add(cameraSupplierProductCodeEntry, 1, 1);

            eSearchSupplierCamera = new Entry
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry)),
                Placeholder = "Search Supplier"
            };
            eSearchSupplierCamera.SetBinding(Entry.TextProperty, "SearchSupplier");
            eSearchSupplierCamera.TextChanged += ESearchSupplierCamera_TextChanged;
            eSearchSupplierCamera.SetBinding(VisualElement.IsVisibleProperty, "IsShowSupplier");
            cameraGrid.Children.Add(eSearchSupplierCamera, 0, 3, 2, 3);

            var cameraSupplierPicker = new Picker
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Picker)),
                ItemDisplayBinding = new Binding("Display")
            };
            cameraSupplierPicker.SetBinding(Picker.ItemsSourceProperty, "FilteredSuppliers");
            cameraSupplierPicker.SetBinding(Picker.SelectedItemProperty, "Supplier");
            cameraSupplierPicker.SetBinding(VisualElement.IsVisibleProperty, "IsShowSupplier");
            cameraGrid.Children.Add(cameraSupplierPicker, 0, 3, 3, 4);

            var cameraPanel = new StackLayout { Orientation = StackOrientation.Vertical };
            cameraPanel.SetBinding(VisualElement.IsVisibleProperty, "IsCameraScanEnabled");
            cameraPanel.Children.Add(cameraGrid);

            // barcode list
            productBarcodeList = new Syncfusion.ListView.XForms.SfListView
            {
                AllowSwiping = true,
                ItemSize = 60,
                AutoFitMode = Syncfusion.ListView.XForms.AutoFitMode.Height,
                HeaderTemplate = CreateHeaderTemplate(),
                ItemTemplate = CreateBarcodeItemTemplate(),
                RightSwipeTemplate = CreateDeleteBarcodeTemplate()
            };
            productBarcodeList.SwipeEnded += productBarcodeList_SwipeEnded;
            productBarcodeList.SetBinding(Syncfusion.ListView.XForms.SfListView.ItemsSourceProperty, "ProductBarcodeList");

            var listPanel = new StackLayout { VerticalOptions = LayoutOptions.CenterAndExpand };
            listPanel.Children.Add(productBarcodeList);

            var bodyGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
            bodyGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            bodyGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
            bodyGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            bodyGrid.Children.Add(manualPanel, 0, 0);
            bodyGrid.Children.Add(cameraPanel, 0, 0);
            bodyGrid.Children.Add(listPanel, 0, 1);

            // footer
            var footerGrid = new Grid { Padding = new Thickness(5, 10, 5, 5) };
            footerGrid.RowDefinitions.Add(new RowDefinition { Height = 50 });

            butCancel = new Button { Text = "Cancel" };
            butCancel.Clicked += ButCancel_Clicked;
            footerGrid.Children.Add(butCancel, 0, 0);

            var addButton = new Button { Text = "Add" };
            addButton.SetBinding(Button.CommandProperty, "AddProductBarcode");
            addButton.SetBinding(VisualElement.IsVisibleProperty, "IsCameraScanDisabled");

            var scanButton = new Button { Text = "Scan", BackgroundColor = Color.Red };
            scanButton.SetBinding(Button.CommandProperty, "CameraScanCommand");
            scanButton.SetBinding(VisualElement.IsVisibleProperty, "IsCameraScanEnabled");

            var actionPanel = new StackLayout { Orientation = StackOrientation.Horizontal };
            actionPanel.Children.Add(addButton);
            actionPanel.Children.Add(scanButton);
            footerGrid.Children.Add(actionPanel, 1, 0);

            var modalContent = new StackLayout();
            modalContent.Children.Add(descriptionPanel);
            modalContent.Children.Add(bodyGrid);
            modalContent.Children.Add(footerGrid);

            var barcodeModal = new Modals.Modal
            {
                IsVisible = false,
                BackgroundColor = Color.White
            };
            barcodeModal.SetBinding(Modals.Modal.PopupShowProperty, "IsPopup");
            RelativeLayout.SetXConstraint(barcodeModal, Constraint.RelativeToParent(parent => parent.Width * 0));
            RelativeLayout.SetYConstraint(barcodeModal, Constraint.RelativeToParent(parent => parent.Height * 0));
            RelativeLayout.SetWidthConstraint(barcodeModal, Constraint.RelativeToParent(parent => parent.Width * 0));
            RelativeLayout.SetHeightConstraint(barcodeModal, Constraint.RelativeToParent(parent => parent.Height * 0));
            barcodeModal.Content = modalContent;

            var rootGrid = new Grid();
            rootGrid.Children.Add(productGrid);
            rootGrid.Children.Add(new Controls.Loading());
            rootGrid.Children.Add(barcodeModal);

            Content = rootGrid;
        }
    }
}
