/*
 * Builds a popup page in code: five sections stacked in one layout, each shown or hidden by a
 * boolean bound on the binding context, with entries, pickers and buttons bound to its properties
 * and commands.
 */
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Modals
{
public partial class StocktakeModal : ContentPage
{
    #pragma warning disable 649, 169
    private Entry ProductQty;

    private Entry ProductWeight;

    private Button btnCancel;

    private Button btnEditCancel;

    private Label lblStatus;

    private ProgressBar pbUploadProgress;

    private DatePicker dtePickEndDate;

    private DatePicker dtePickStartDate;

    private Entry txtStocktakeShowPass;

    private Button btnReUploadCancel;

    private SearchBar sbSearchSerial;
    #pragma warning restore 649, 169  

    private void InitializeComponent()
    {
        var notConverter = new NotConverter();
        Resources = new ResourceDictionary
        {
            { "indexToColorConverter", new IndexToColorConverter() },
            { "notConvert", notConverter }
        };
        var labelBoldStyle = (Style)Application.Current.Resources["LabelBoldStyle"];

        var rootLayout = new StackLayout
        {
            VerticalOptions = LayoutOptions.FillAndExpand,
            HorizontalOptions = LayoutOptions.FillAndExpand
        };

        // Item lookup
        var itemLookupLayout = new StackLayout();
        itemLookupLayout.SetBinding(VisualElement.IsVisibleProperty, "IsItemLookup");

        var standardLayout = new StackLayout();
        standardLayout.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsVisionCustom", converter: notConverter));

        var standardGrid = new Grid { Padding = new Thickness(5), VerticalOptions = LayoutOptions.FillAndExpand };
        AddRows(standardGrid, GridLength.Star, GridLength.Auto, GridLength.Auto, GridLength.Star);
        AddColumns(standardGrid, new GridLength(80), GridLength.Star);

        standardGrid.Children.Add(new Label
        {
            Text = "Item:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        }, 0, 0);

        var standardDescLabel = new Label
        {
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        standardDescLabel.SetBinding(Label.TextProperty, "ProductDesc");
        standardGrid.Children.Add(standardDescLabel, 1, 0);

        standardGrid.Children.Add(new Label
        {
            Text = "Qty:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand
        }, 0, 1);

        ProductQty = new Entry { HorizontalOptions = LayoutOptions.FillAndExpand, Keyboard = Keyboard.Numeric };
        ProductQty.SetBinding(Entry.TextProperty, "ProductQty");
        standardGrid.Children.Add(ProductQty, 1, 1);

        standardGrid.Children.Add(new Label
        {
            Text = "Weight:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand
        }, 0, 2);

        ProductWeight = new Entry { HorizontalOptions = LayoutOptions.FillAndExpand, Keyboard = Keyboard.Numeric };
        ProductWeight.SetBinding(Entry.TextProperty, "ProductWeight");
        standardGrid.Children.Add(ProductWeight, 1, 2);

        var weightTypeSwitch = new Switch { HorizontalOptions = LayoutOptions.Start };
        weightTypeSwitch.SetBinding(Switch.IsToggledProperty, "IsSingleWeight");
        weightTypeSwitch.SetBinding(VisualElement.IsVisibleProperty, "IsWeightTypeVisible");
        standardGrid.Children.Add(weightTypeSwitch, 0, 3);

        var weightTypeLabel = new Label
        {
            FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
            VerticalTextAlignment = TextAlignment.Center
        };
        weightTypeLabel.SetBinding(Label.TextProperty, "WeightTypeText");
        weightTypeLabel.SetBinding(VisualElement.IsVisibleProperty, "IsWeightTypeVisible");
        standardGrid.Children.Add(weightTypeLabel, 1, 3);

        standardLayout.Children.Add(standardGrid);
        itemLookupLayout.Children.Add(standardLayout);

        var visionLayout = new StackLayout();
        visionLayout.SetBinding(VisualElement.IsVisibleProperty, "IsVisionCustom");

        var visionGrid = new Grid { Padding = new Thickness(5), VerticalOptions = LayoutOptions.FillAndExpand };
        AddRows(visionGrid, GridLength.Star, GridLength.Auto);
        AddColumns(visionGrid, new GridLength(80), GridLength.Star);

        visionGrid.Children.Add(new Label
        {
            Text = "Item:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        }, 0, 0);

        var visionDescLabel = new Label
        {
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        visionDescLabel.SetBinding(Label.TextProperty, "ProductDesc");
        visionGrid.Children.Add(visionDescLabel, 1, 0);

        visionGrid.Children.Add(new Label
        {
            Text = "Qty:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand
        }, 0, 1);

        var visionQtyEntry = new Custom_Classes.CustomSelectAllEntry { HorizontalOptions = LayoutOptions.FillAndExpand, Keyboard = Keyboard.Numeric };
        visionQtyEntry.SetBinding(Entry.TextProperty, "ProductQty");
        visionQtyEntry.SetBinding(Custom_Classes.CustomSelectAllEntry.MakeFocusProperty, "ProductQtyMakeFocus");
        visionGrid.Children.Add(visionQtyEntry, 1, 1);

        visionLayout.Children.Add(visionGrid);
        itemLookupLayout.Children.Add(visionLayout);

        var addButtonsGrid = new Grid { Padding = new Thickness(0, 5, 0, 0) };
        addButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsItemEdit", converter: notConverter));
        AddRows(addButtonsGrid, GridLength.Auto);

        btnCancel = new Button { Text = "Cancel" };
        btnCancel.SetBinding(Button.CommandProperty, "ClosePopUpCommand");
        addButtonsGrid.Children.Add(btnCancel, 0, 0);

        var okButton = new Button { Text = "OK" };
        okButton.SetBinding(Button.CommandProperty, "OKCommand");
        addButtonsGrid.Children.Add(okButton, 1, 0);

        itemLookupLayout.Children.Add(addButtonsGrid);

        var editButtonsGrid = new Grid { Padding = new Thickness(0, 5, 0, 0) };
        editButtonsGrid.SetBinding(VisualElement.IsVisibleProperty, "IsItemEdit");
        AddRows(editButtonsGrid, GridLength.Auto);

        btnEditCancel = new Button { Text = "Cancel" };
        btnEditCancel.SetBinding(Button.CommandProperty, "ClosePopUpCommand");
        editButtonsGrid.Children.Add(btnEditCancel, 0, 0);

        var editOkButton = new Button { Text = "OK" };
        editOkButton.SetBinding(Button.CommandProperty, "EditOKCommand");
        editButtonsGrid.Children.Add(editOkButton, 1, 0);

        itemLookupLayout.Children.Add(editButtonsGrid);
        rootLayout.Children.Add(itemLookupLayout);

        // Broken carton
        var brokenCartonLayout = new StackLayout();
        brokenCartonLayout.SetBinding(VisualElement.IsVisibleProperty, "IsScanBrokenCarton");

        var brokenCartonGrid = new Grid { Padding = new Thickness(5), VerticalOptions = LayoutOptions.FillAndExpand };
        AddRows(brokenCartonGrid, GridLength.Star, GridLength.Auto, GridLength.Auto);
        AddColumns(brokenCartonGrid, new GridLength(80), GridLength.Star);

        brokenCartonGrid.Children.Add(new Label
        {
            Text = "Item:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        }, 0, 0);

        var brokenCartonDescLabel = new Label
        {
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        brokenCartonDescLabel.SetBinding(Label.TextProperty, "ProductDesc");
        brokenCartonGrid.Children.Add(brokenCartonDescLabel, 1, 0);

        brokenCartonGrid.Children.Add(new Label
        {
            Text = "Qty:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand
        }, 0, 1);

        var brokenCartonQtyEntry = new Custom_Classes.CustomSelectAllEntry { HorizontalOptions = LayoutOptions.FillAndExpand, Keyboard = Keyboard.Numeric };
        brokenCartonQtyEntry.SetBinding(Entry.TextProperty, "ProductQty");
        brokenCartonQtyEntry.SetBinding(Custom_Classes.CustomSelectAllEntry.MakeFocusProperty, "ProductQtyMakeFocus");
        brokenCartonGrid.Children.Add(brokenCartonQtyEntry, 1, 1);

        brokenCartonGrid.Children.Add(new Label
        {
            Text = "Weight:",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand
        }, 0, 2);

        var brokenCartonWeightEntry = new Custom_Classes.CustomSelectAllEntry { HorizontalOptions = LayoutOptions.FillAndExpand, Keyboard = Keyboard.Numeric };
        brokenCartonWeightEntry.SetBinding(Entry.TextProperty, "ProductWeight");
        brokenCartonGrid.Children.Add(brokenCartonWeightEntry, 1, 2);

        brokenCartonLayout.Children.Add(brokenCartonGrid);

        var brokenCartonButtonsGrid = new Grid { Padding = new Thickness(0, 20, 0, 0) };
        AddRows(brokenCartonButtonsGrid, new GridLength(70));

        var cancelBrokenCartonButton = new Button { Text = "Cancel" };
        cancelBrokenCartonButton.SetBinding(Button.CommandProperty, "CancelBrokenCartonCommand");
        brokenCartonButtonsGrid.Children.Add(cancelBrokenCartonButton, 0, 0);

        var completeBrokenCartonButton = new Button { Text = "Complete" };
        completeBrokenCartonButton.SetBinding(Button.CommandProperty, "CompleteBrokenCartonCommand");
        brokenCartonButtonsGrid.Children.Add(completeBrokenCartonButton, 1, 0);

        brokenCartonLayout.Children.Add(brokenCartonButtonsGrid);
        rootLayout.Children.Add(brokenCartonLayout);

        // Upload progress
        var uploadLayout = new StackLayout
        {
            Orientation = StackOrientation.Vertical,
            VerticalOptions = LayoutOptions.CenterAndExpand
        };
        uploadLayout.SetBinding(VisualElement.IsVisibleProperty, "IsUploadingData");

        lblStatus = new Label();
        lblStatus.SetBinding(Label.TextProperty, "ProgressStatus");
        uploadLayout.Children.Add(lblStatus);

        pbUploadProgress = new ProgressBar { HorizontalOptions = LayoutOptions.FillAndExpand };
        pbUploadProgress.SetBinding(ProgressBar.ProgressProperty, "ProgressProcess");
        uploadLayout.Children.Add(pbUploadProgress);

        uploadLayout.Children.Add(new Label { Text = "" });
        rootLayout.Children.Add(uploadLayout);

        // Re-upload
        var reUploadLayout = new StackLayout();
        reUploadLayout.SetBinding(VisualElement.IsVisibleProperty, "IsReUpload");

        var reUploadGrid = new Grid { Padding = new Thickness(5), VerticalOptions = LayoutOptions.FillAndExpand };
        AddRows(reUploadGrid, GridLength.Star, GridLength.Auto, GridLength.Auto, GridLength.Auto);
        AddColumns(reUploadGrid, new GridLength(100), GridLength.Star);

        var locationLabel = new Label
        {
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        locationLabel.SetBinding(Label.TextProperty, "Stocktake.StockTakeLocationDescription");
        Grid.SetRow(locationLabel, 0);
        Grid.SetColumnSpan(locationLabel, 2);
        reUploadGrid.Children.Add(locationLabel);

        reUploadGrid.Children.Add(new Label
        {
            Text = "End Date: ",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        }, 0, 1);

        dtePickEndDate = new DatePicker
        {
            Format = "dd/MM/yyyy",
            HorizontalOptions = LayoutOptions.FillAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        dtePickEndDate.SetBinding(DatePicker.DateProperty, "EndDate");
        reUploadGrid.Children.Add(dtePickEndDate, 1, 1);

        reUploadGrid.Children.Add(new Label
        {
            Text = "Start Date: ",
            Style = labelBoldStyle,
            HorizontalOptions = LayoutOptions.StartAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        }, 0, 2);

        dtePickStartDate = new DatePicker
        {
            Format = "dd/MM/yyyy",
            HorizontalOptions = LayoutOptions.FillAndExpand,
            VerticalOptions = LayoutOptions.StartAndExpand
        };
        dtePickStartDate.SetBinding(DatePicker.DateProperty, "StartDate");
        reUploadGrid.Children.Add(dtePickStartDate, 1, 2);

        txtStocktakeShowPass = new Entry
        {
            Placeholder = "Password...",
            Keyboard = Keyboard.Text,
            IsPassword = true
        };
        txtStocktakeShowPass.SetBinding(Entry.TextProperty, "StocktakePassCheck");
        Grid.SetRow(txtStocktakeShowPass, 3);
        Grid.SetColumnSpan(txtStocktakeShowPass, 2);
        reUploadGrid.Children.Add(txtStocktakeShowPass);

        reUploadLayout.Children.Add(reUploadGrid);

        var reUploadButtonsGrid = new Grid { Padding = new Thickness(0, 20, 0, 0) };
        AddRows(reUploadButtonsGrid, new GridLength(70));

        btnReUploadCancel = new Button { Text = "Cancel" };
        btnReUploadCancel.SetBinding(Button.CommandProperty, "ClosePopUpCommand");
        reUploadButtonsGrid.Children.Add(btnReUploadCancel, 0, 0);

        var uploadButton = new Button { Text = "Upload" };
        uploadButton.SetBinding(Button.CommandProperty, "ReUploadNoClearCommand");
        reUploadButtonsGrid.Children.Add(uploadButton, 1, 0);

        var clearButton = new Button { Text = "Clear" };
        clearButton.SetBinding(Button.CommandProperty, "ReUploadCommand");
        reUploadButtonsGrid.Children.Add(clearButton, 2, 0);

        reUploadLayout.Children.Add(reUploadButtonsGrid);
        rootLayout.Children.Add(reUploadLayout);

        // Traceable serial selection
        var traceableLayout = new StackLayout();
        traceableLayout.SetBinding(VisualElement.IsVisibleProperty, "IsPopupTraceable");

        var serialGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
        AddRows(serialGrid, GridLength.Auto, GridLength.Auto);

        sbSearchSerial = new SearchBar
        {
            Placeholder = "Search Serial No",
            HorizontalOptions = LayoutOptions.FillAndExpand
        };
        sbSearchSerial.SetBinding(SearchBar.SearchCommandProperty, "SearchSerialCommand");
        sbSearchSerial.SetBinding(SearchBar.SearchCommandParameterProperty, new Binding("Text", source: sbSearchSerial));
        Grid.SetRow(sbSearchSerial, 0);
        serialGrid.Children.Add(sbSearchSerial);

        var serialPicker = new Picker();
        Grid.SetRow(serialPicker, 1);
        serialPicker.SetBinding(Picker.ItemsSourceProperty, "FilteredSerialList");
        serialPicker.ItemDisplayBinding = new Binding("DisplayText");
        serialPicker.SetBinding(Picker.SelectedItemProperty, "PickerSerialNo");
        serialGrid.Children.Add(serialPicker);

        traceableLayout.Children.Add(serialGrid);

        var traceableButtonsGrid = new Grid { Padding = new Thickness(5, 30, 5, 5) };
        AddRows(traceableButtonsGrid, new GridLength(50));
        AddColumns(traceableButtonsGrid, GridLength.Star, GridLength.Star);

        var traceableCancelButton = new Button { Text = "Cancel" };
        traceableCancelButton.SetBinding(Button.CommandProperty, "ClosePopUpCommand");
        traceableButtonsGrid.Children.Add(traceableCancelButton, 0, 0);

        var traceableOkButton = new Button { Text = "Ok" };
        traceableOkButton.SetBinding(Button.CommandProperty, "TraceableCommand");
        traceableButtonsGrid.Children.Add(traceableOkButton, 1, 0);

        traceableLayout.Children.Add(traceableButtonsGrid);
        rootLayout.Children.Add(traceableLayout);

        Content = rootLayout;
    }

    /// <summary>
    /// Appends one row per height in the given order, so the row indexes used in Children.Add match
    /// argument positions.
    /// </summary>
    private static void AddRows(Grid grid, params GridLength[] heights)
    {
        foreach (var height in heights)
        {
            grid.RowDefinitions.Add(new RowDefinition { Height = height });
        }
    }

    private static void AddColumns(Grid grid, params GridLength[] widths)
    {
        foreach (var width in widths)
        {
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = width });
        }
    }
}
}
