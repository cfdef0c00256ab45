/*
 * Builds the batch popup's content in code. A root stack holds two panels: one for choosing a
 * batch, shown while IsPopupSelectBatch is true, and one for entering a manual tare, shown while
 * IsManualTare is true. Each panel binds to whatever BindingContext the root inherits. The
 * selection panel filters by date and species, lists batches, and hands Select and Close to bound
 * commands. The tare panel takes a numeric entry and leaves Ok and Cancel to click handlers. Every
 * named control is registered in a NameScope attached to the root, and styles are resolved through
 * FindStyle.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class BuildBatchPage : BaseScannerPage
    {
        /// <summary>
        /// Returns the finished root typed as object, which is the shape a DataTemplate factory
        /// takes, like the header and item factories passed to the list below.
        /// </summary>
        private object LoadBatchPopupTemplate()
        {
            var root = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            // Attaching a fresh NameScope to the root means the names registered below belong to
            // this popup's tree, so lookups by name start from the root and do not collide with
            // the page's own names.
            var nameScope = new NameScope();
            NameScope.SetNameScope(root, nameScope);

            // Batch selection panel
            var selectBatchPanel = new StackLayout();
            // No Source is given, so this binding and all later ones resolve against the inherited
            // BindingContext.
            selectBatchPanel.SetBinding(VisualElement.IsVisibleProperty, "IsPopupSelectBatch");

            // The filter grid has two fixed 50-unit rows, an 80-unit label column, and a star
            // column that gives each input the remaining width.
            var filterGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            filterGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            filterGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            filterGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });
            filterGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var lblBatchDate = new Label
            {
                Style = FindStyle("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center,
                Text = "Date:"
            };
            ((INameScope)nameScope).RegisterName("lblBatchDate", lblBatchDate);
            // Children.Add(view, left, top) places the label at column 0, row 0. The picker next
            // to it goes into column 1 of the same row.
            filterGrid.Children.Add(lblBatchDate, 0, 0);

            var datepickerSelectedBatchDate = new CustomDatePicker();
            ((INameScope)nameScope).RegisterName("datepickerSelectedBatchDate", datepickerSelectedBatchDate);
            datepickerSelectedBatchDate.SetBinding(DatePicker.DateProperty, "BatchDate");
            // The date is shown day first, so the fifth of March reads 05/03 and not 03/05.
            datepickerSelectedBatchDate.Format = "dd/MM/yyyy";
            datepickerSelectedBatchDate.DateSelected += DatepickerSelectedBatchDate_DateSelected;
            filterGrid.Children.Add(datepickerSelectedBatchDate, 1, 0);

            var lblSpecies = new Label
            {
                Style = FindStyle("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center,
                Text = "Species:"
            };
            ((INameScope)nameScope).RegisterName("lblSpecies", lblSpecies);
            filterGrid.Children.Add(lblSpecies, 0, 1);

            var pickerSpeciesList = new CustomPicker();
            ((INameScope)nameScope).RegisterName("pickerSpeciesList", pickerSpeciesList);
            pickerSpeciesList.SetBinding(Picker.ItemsSourceProperty, "SpeciesList");
            pickerSpeciesList.SetBinding(Picker.SelectedItemProperty, "CheckSpecie");
            // Each species item shows its fldSpecieDescription text, while SelectedItem carries
            // the whole object to CheckSpecie.
            pickerSpeciesList.ItemDisplayBinding = new Binding("fldSpecieDescription");
            pickerSpeciesList.SelectedIndexChanged += PickerSpeciesList_SelectedIndexChanged;
            filterGrid.Children.Add(pickerSpeciesList, 1, 1);

            selectBatchPanel.Children.Add(filterGrid);

            var lstBatchs = new SfListView();
            ((INameScope)nameScope).RegisterName("lstBatchs", lstBatchs);
            lstBatchs.SetValue(global::Xamarin.Forms.Layout.PaddingProperty, new Thickness(5, 5, 5, 5));
            // A height of 60 is the starting row size. AutoFitMode.Height lets a row grow when its
            // content needs more room.
            lstBatchs.ItemSize = 60d;
            lstBatchs.AutoFitMode = AutoFitMode.Height;
            lstBatchs.SetBinding(SfListView.SelectedItemProperty, "SelectedBatch");
            lstBatchs.SetBinding(SfListView.ItemsSourceProperty, "BatchList");
            // The header and item layouts are also built in code by factory methods instead of
            // XAML.
            lstBatchs.HeaderTemplate = new DataTemplate(LoadBatchListHeaderTemplate);
            lstBatchs.ItemTemplate = new DataTemplate(LoadBatchListItemTemplate);
            selectBatchPanel.Children.Add(lstBatchs);

            var buttonGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            buttonGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            buttonGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            buttonGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var btnSelect = new Button { Text = "Select" };
            ((INameScope)nameScope).RegisterName("btnSelect", btnSelect);
            btnSelect.SetBinding(Button.CommandProperty, "SelectBatchCommand");
            // Only the column is set, so the button takes the default row 0, which is the grid's
            // single 50-unit row.
            Grid.SetColumn(btnSelect, 0);
            buttonGrid.Children.Add(btnSelect);

            var btnClose = new Button { Text = "Close" };
            ((INameScope)nameScope).RegisterName("btnClose", btnClose);
            btnClose.SetBinding(Button.CommandProperty, "CloseCommand");
            Grid.SetColumn(btnClose, 1);
            buttonGrid.Children.Add(btnClose);

            selectBatchPanel.Children.Add(buttonGrid);
            root.Children.Add(selectBatchPanel);

            // Manual tare panel
            var manualTarePanel = new StackLayout();
            // This flag is bound separately from the selection panel's flag, so which panel shows
            // depends only on the two bound values.
            manualTarePanel.SetBinding(VisualElement.IsVisibleProperty, "IsManualTare");

            var tareGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            tareGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            tareGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            tareGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            tareGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var lblManualTare = new Label
            {
                Text = "Manual Tare:",
                Style = FindStyle("LabelBoldStyle")
            };
            ((INameScope)nameScope).RegisterName("lblManualTare", lblManualTare);
            tareGrid.Children.Add(lblManualTare, 0, 0);

            // Keyboard.Numeric only changes the on-screen keyboard. The bound ManualTare value
            // still receives whatever text the entry holds.
            var txtManualTare = new CustomSelectAllEntry { Keyboard = Keyboard.Numeric };
            ((INameScope)nameScope).RegisterName("txtManualTare", txtManualTare);
            txtManualTare.SetBinding(Entry.TextProperty, "ManualTare");
            tareGrid.Children.Add(txtManualTare, 1, 0);

            var btnManualTareOk = new Button
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)),
                Text = "Ok"
            };
            ((INameScope)nameScope).RegisterName("btnManualTareOk", btnManualTareOk);
            // Ok and Cancel use click handlers on the page, unlike Select and Close, which go
            // through bound commands.
            btnManualTareOk.Clicked += BtnManualTareOk_Clicked;
            tareGrid.Children.Add(btnManualTareOk, 0, 1);

            var btnManualTareCancel = new Button
            {
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button)),
                Text = "Cancel"
            };
            ((INameScope)nameScope).RegisterName("btnManualTareCancel", btnManualTareCancel);
            btnManualTareCancel.Clicked += BtnManualTareCancel_Clicked;
            tareGrid.Children.Add(btnManualTareCancel, 1, 1);

            manualTarePanel.Children.Add(tareGrid);
            root.Children.Add(manualTarePanel);

            return root;
        }

        /// <summary>
        /// Looks in the page's resources first and then in the application's, so a page-level
        /// "LabelBoldStyle" overrides an app-wide one. If the key is missing in both, or the value
        /// found is not a Style, it returns null, and the label keeps its default appearance.
        /// </summary>
        private Style FindStyle(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value as Style;
            if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
                return value as Style;
            return null;
        }
    }
}
