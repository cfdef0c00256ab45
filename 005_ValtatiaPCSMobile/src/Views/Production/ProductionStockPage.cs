/*
 * Builds the production stock screen in code as a vertical stack inside a single-cell root grid.
 * From top to bottom it holds a header row with show-all, refresh and three filter labels, a row
 * of filter buttons, a start/end date row, a record count above the list, and a row of navigation
 * buttons. Every button, label, picker and the list bind by property name to the page's binding
 * context, so the screen does nothing until a context with those names is set. The one event wired
 * here is the list's ItemTapped. The slvListItems field is the only piece of this tree kept on the
 * page, and it is registered by name so lookups by name can find it.
 */
using Valtatia.PCS.Mobile.Controls;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Valtatia.PCS.Mobile.Views.Production {
	public partial class ProductionStockPage : BaseScannerPage {
		/// <summary>
		/// Builds the page in code; bindings resolve against the page BindingContext, and loading
		/// is added last so it overlays the layout. Runs after the XAML's InitializeComponent,
		/// which loads the page's resources (the item template).
		/// </summary>
		private void InitializeContent() {
			// Reads only the application-level resource dictionary, so every style key used below
			// must be defined there; the page's own resources are not consulted for these styles.
			Style GetStyle(string key) => (Style)Application.Current.Resources[key];

			// The root grid has no row or column definitions, so every child shares one cell,
			// which is what lets the loading control sit over the whole layout.
			var rootGrid = new Grid();
			var layout = new StackLayout();
			var loading = new Controls.Loading();

			// Stored in a field rather than a local so the ItemTapped handler and other members of
			// the page can reach the list after construction.
			slvListItems = new SfListView();
			// Reuses any name scope already attached to the page and creates one only if none
			// exists, so names registered elsewhere on the page stay findable alongside this one.
			INameScope nameScope = NameScope.GetNameScope(this) ?? new NameScope();
			NameScope.SetNameScope(this, nameScope);
			// RegisterName rejects a name that is already registered in the scope, so this method
			// is expected to run once per page instance.
			nameScope.RegisterName("slvListItems", slvListItems);
			// Fills StyleId only when nothing has set it yet, so an existing identifier is kept.
			if (slvListItems.StyleId == null) {
				slvListItems.StyleId = "slvListItems";
			}

			Title = "Production Stock";
			layout.Padding = new Thickness(5d, 5d, 5d, 5d);

			// Header: show all / refresh and the current filter labels
			var grid = new Grid();
			// Four equal star columns give each a quarter of the width; for example, a 360-unit
			// page minus 10 units of padding leaves 87.5 per column, and the filter labels
			// spanning columns 2 and 3 get 175.
			grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
			grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

			var showAllButton = new Button { Text = "SHOW ALL", Style = GetStyle("MicroButton") };
			showAllButton.SetBinding(Button.CommandProperty, "ShowAllCommand");
			Grid.SetRow(showAllButton, 0);
			Grid.SetColumn(showAllButton, 0);
			grid.Children.Add(showAllButton);

			var refreshButton = new Button { Text = "REFRESH", Style = GetStyle("MicroButton") };
			refreshButton.SetBinding(Button.CommandProperty, "RefreshCommand");
			Grid.SetRow(refreshButton, 0);
			Grid.SetColumn(refreshButton, 1);
			grid.Children.Add(refreshButton);

			var filterLabelsGrid = new Grid();
			Grid.SetRow(filterLabelsGrid, 0);
			Grid.SetColumn(filterLabelsGrid, 2);
			Grid.SetColumnSpan(filterLabelsGrid, 2);
			// The three star rows split the filter-label block evenly among species, type and
			// category. The outer header row is Auto, so its height comes from the measured
			// children.
			filterLabelsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
			filterLabelsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
			filterLabelsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });

			var speciesLabel = new Label();
			speciesLabel.SetBinding(Label.TextProperty, "SpeciesLabel");
			speciesLabel.Style = GetStyle("LabelSmallBoldStyle");
			Grid.SetRow(speciesLabel, 0);
			filterLabelsGrid.Children.Add(speciesLabel);

			var typeLabel = new Label();
			typeLabel.SetBinding(Label.TextProperty, "TypeLabel");
			typeLabel.Style = GetStyle("LabelSmallBoldStyle");
			Grid.SetRow(typeLabel, 1);
			filterLabelsGrid.Children.Add(typeLabel);

			var categoryLabel = new Label();
			categoryLabel.SetBinding(Label.TextProperty, "CategoryLabel");
			categoryLabel.Style = GetStyle("LabelSmallBoldStyle");
			Grid.SetRow(categoryLabel, 2);
			filterLabelsGrid.Children.Add(categoryLabel);

			grid.Children.Add(filterLabelsGrid);
			layout.Children.Add(grid);

			// Filter selection buttons
			var filterButtonsGrid = new Grid();
			// Fixed 50-unit row with four equal columns, matching the header's column split so the
			// buttons line up under it.
			filterButtonsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
			filterButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			filterButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			filterButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			filterButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

			var speciesButton = new Button { Text = "SPECIES", Style = GetStyle("MicroButton") };
			speciesButton.SetBinding(Button.CommandProperty, "SelectSpeciesCommand");
			Grid.SetColumn(speciesButton, 0);
			filterButtonsGrid.Children.Add(speciesButton);

			var typeButton = new Button { Text = "TYPE", Style = GetStyle("MicroButton") };
			typeButton.SetBinding(Button.CommandProperty, "SelectTypeCommand");
			Grid.SetColumn(typeButton, 1);
			filterButtonsGrid.Children.Add(typeButton);

			var categoryButton = new Button { Text = "CATEGORY", Style = GetStyle("MicroButton") };
			categoryButton.SetBinding(Button.CommandProperty, "SelectCategoryCommand");
			Grid.SetColumn(categoryButton, 2);
			filterButtonsGrid.Children.Add(categoryButton);

			// The text is bound to the view model instead of being fixed, unlike the other
			// buttons.
			var deselectAllButton = new Button();
			deselectAllButton.SetBinding(Button.TextProperty, "DeselectAllLabel");
			deselectAllButton.Style = GetStyle("MicroButton");
			deselectAllButton.SetBinding(Button.CommandProperty, "DeselectAllCommand");
			Grid.SetColumn(deselectAllButton, 3);
			filterButtonsGrid.Children.Add(deselectAllButton);

			layout.Children.Add(filterButtonsGrid);

			// Date range
			var dateRangeGrid = new Grid();
			// The label columns are Auto and size to "START:" and "END:"; the two star columns
			// divide whatever width is left equally between the pickers.
			dateRangeGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(40) });
			dateRangeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
			dateRangeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			dateRangeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
			dateRangeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

			var startLabel = new Label { Text = "START:", Style = GetStyle("LabelSmallBoldStyle"), VerticalOptions = LayoutOptions.Center };
			Grid.SetColumn(startLabel, 0);
			dateRangeGrid.Children.Add(startLabel);

			var datePickerStart = new DatePicker();
			// DatePicker.Date binds two-way by default, so a date the user picks is written back
			// to StartDate (and EndDate below).
			datePickerStart.SetBinding(DatePicker.DateProperty, "StartDate");
			datePickerStart.FontSize = Device.GetNamedSize(NamedSize.Small, typeof(DatePicker));
			Grid.SetColumn(datePickerStart, 1);
			dateRangeGrid.Children.Add(datePickerStart);

			var endLabel = new Label { Text = "END:", Style = GetStyle("LabelSmallBoldStyle"), VerticalOptions = LayoutOptions.Center };
			Grid.SetColumn(endLabel, 2);
			dateRangeGrid.Children.Add(endLabel);

			var datePickerEnd = new DatePicker();
			datePickerEnd.SetBinding(DatePicker.DateProperty, "EndDate");
			datePickerEnd.FontSize = Device.GetNamedSize(NamedSize.Small, typeof(DatePicker));
			Grid.SetColumn(datePickerEnd, 3);
			dateRangeGrid.Children.Add(datePickerEnd);

			layout.Children.Add(dateRangeGrid);

			// Record count and list
			var listLayout = new StackLayout();

			var recordsLabel = new Label();
			recordsLabel.SetBinding(Label.TextProperty, "NumberOfRecords");
			recordsLabel.Style = GetStyle("LabelMediumBoldStyle");
			listLayout.Children.Add(recordsLabel);

			slvListItems.SetBinding(SfListView.ItemsSourceProperty, "ListItems");
			slvListItems.SetBinding(SfListView.SelectedItemProperty, "SelectedItem");
			// Each row is measured to its content's height instead of using one fixed row height.
			slvListItems.AutoFitMode = AutoFitMode.DynamicHeight;
			slvListItems.ItemTapped += slvListItems_ItemTapped;

			// The parent array contains the template itself, so it can only be filled in after the
			// DataTemplate exists. The template calls the loader's LoadDataTemplate whenever it
			// needs header content.
			var headerLoader = new HeaderTemplateLoader { root = this };
			var headerTemplate = new DataTemplate(headerLoader.LoadDataTemplate);
			headerLoader.parentValues = new object[] { headerTemplate, slvListItems, listLayout, layout, rootGrid, this };
			slvListItems.HeaderTemplate = headerTemplate;

			// Same loader pattern as the header, with its own array that references this item
			// template.
			var itemLoader = new ItemTemplateLoader { root = this };
			var itemTemplate = new DataTemplate(itemLoader.LoadDataTemplate);
			itemLoader.parentValues = new object[] { itemTemplate, slvListItems, listLayout, layout, rootGrid, this };
			slvListItems.ItemTemplate = itemTemplate;

			// The record count and the list share a stack, so the count stays directly above the
			// list.
			listLayout.Children.Add(slvListItems);
			layout.Children.Add(listLayout);

			// Navigation buttons
			var navigationButtonsGrid = new Grid();
			// Three equal columns for the navigation buttons, each taking a third of the width at
			// a fixed 50-unit height.
			navigationButtonsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
			navigationButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			navigationButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			navigationButtonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

			var pickingButton = new Button { Text = "PICKING", Style = GetStyle("MicroButton") };
			pickingButton.SetBinding(Button.CommandProperty, "PickingCommand");
			Grid.SetColumn(pickingButton, 0);
			navigationButtonsGrid.Children.Add(pickingButton);

			var productionSummaryButton = new Button { Text = "PRODUCTION SUMMARY", Style = GetStyle("MicroButton") };
			productionSummaryButton.SetBinding(Button.CommandProperty, "ProductionSummaryCommand");
			Grid.SetColumn(productionSummaryButton, 1);
			navigationButtonsGrid.Children.Add(productionSummaryButton);

			var productionButton = new Button { Text = "PRODUCTION", Style = GetStyle("MicroButton") };
			productionButton.SetBinding(Button.CommandProperty, "ProductionCommand");
			Grid.SetColumn(productionButton, 2);
			navigationButtonsGrid.Children.Add(productionButton);

			layout.Children.Add(navigationButtonsGrid);

			rootGrid.Children.Add(layout);
			rootGrid.Children.Add(loading);
			// Assigning Content replaces whatever content the page held before with the finished
			// tree.
			Content = rootGrid;
		}
	}
}
