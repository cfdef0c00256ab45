/*
 * Builds the pallet build screen entirely in code and hangs every value on a binding path, so
 * labels, list rows, button commands and visibility all come from whatever BindingContext the page
 * is given. The view tree is nested: a popup layout holds a scroll view, and the scroll view
 * stacks four sections. Those are a header with pallet details and serial/percent controls, the
 * carton list, the totals row and the action buttons. Several page fields, such as popup,
 * productItems and the labels, are assigned here, so they are null until InitializeCodeComponent
 * has run.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        /// <summary>
        /// The popup wraps all page content, and the loading overlay is added after it so it draws
        /// on top.
        /// </summary>
        private void InitializeCodeComponent()
        {
            // No source is given, so this binding resolves against the BindingContext once it is
            // set; until then the title keeps its default value.
            this.SetBinding(TitleProperty, "TitleLabel");

            // The resource lookups use the dictionary indexer and cast directly, so a missing
            // colour key throws here rather than falling back to a default.
            var popupStyle = new PopupStyle
            {
                HeaderBackgroundColor = (Color)Application.Current.Resources["NavigationBarBackgroundColor"],
                HeaderFontAttribute = FontAttributes.Bold,
                HeaderTextAlignment = TextAlignment.Center,
                HeaderTextColor = (Color)Application.Current.Resources["NavigationBarTextColor"]
            };

            // The popup body is built by a template loader that is handed this page as its root;
            // the footer is turned off.
            var popupView = new PopupView
            {
                ShowFooter = false,
                PopupStyle = popupStyle,
                ContentTemplate = new DataTemplate(new PopupContentTemplateLoader { root = this }.LoadDataTemplate)
            };
            // Height and title are bound, so the same popup can be resized and retitled from the
            // view model for different content.
            popupView.SetBinding(VisualElement.HeightRequestProperty, "PopupHeight");
            popupView.SetBinding(PopupView.HeaderTitleProperty, "PopupTitle");

            // StaysOpen keeps the popup up when the user taps outside it, so it only closes when
            // the bound IsPopup value becomes false.
            popup = new SfPopupLayout
            {
                StaysOpen = true,
                PopupView = popupView
            };
            popup.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");

            // Pallet details: location, number and note
            var palletInfoGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
            palletInfoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            palletInfoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            palletInfoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // Captions get a fixed 90-unit column, and the values take whatever width is left.
            palletInfoGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
            palletInfoGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var locationCaption = new Label
            {
                Text = "Location:",
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            palletInfoGrid.Children.Add(locationCaption, 0, 0);

            lblPalletLocation = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            lblPalletLocation.SetBinding(Label.TextProperty, "PalletLocation");
            palletInfoGrid.Children.Add(lblPalletLocation, 1, 0);

            var palletNoCaption = new Label
            {
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            // Unlike the other captions, the pallet number caption text is bound rather than
            // fixed.
            palletNoCaption.SetBinding(Label.TextProperty, "PalletNoLabel");
            palletInfoGrid.Children.Add(palletNoCaption, 0, 1);

            lblPalletNo = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            lblPalletNo.SetBinding(Label.TextProperty, "PalletNo");
            palletInfoGrid.Children.Add(lblPalletNo, 1, 1);

            var noteCaption = new Label
            {
                Text = "Note:",
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            palletInfoGrid.Children.Add(noteCaption, 0, 2);

            lblPalletNote = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            lblPalletNote.SetBinding(Label.TextProperty, "PalletNote");
            palletInfoGrid.Children.Add(lblPalletNote, 1, 2);

            // Serial lookup and split percentage
            var serialGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            // The three fixed rows add up to 50 + 20 + 40 = 110, the same height as the single
            // header row they sit in.
            serialGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            serialGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            serialGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(40) });
            serialGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var serialButton = new Button { Text = "Serial" };
            serialButton.Clicked += butFindSerial_Clicked;
            // The Serial button's visibility has its own flag, independent of the split controls
            // below.
            serialButton.SetBinding(VisualElement.IsVisibleProperty, "ShowSerialButton");
            serialGrid.Children.Add(serialButton, 0, 0);

            var drumPercentLabel = new Label
            {
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            drumPercentLabel.SetBinding(Label.TextProperty, "DrumPercentLabel");
            // The percent caption and the entry both follow IsSplitTransactions, so they always
            // show or hide together.
            drumPercentLabel.SetBinding(VisualElement.IsVisibleProperty, "IsSplitTransactions");
            serialGrid.Children.Add(drumPercentLabel, 0, 1);

            // The numeric keyboard only changes the on-screen keys. Entry.Text binds two-way by
            // default, so typed text flows back into Percent.
            var percentEntry = new CustomSelectAllEntry { Keyboard = Keyboard.Numeric };
            percentEntry.SetBinding(Entry.TextProperty, "Percent");
            percentEntry.SetBinding(VisualElement.IsVisibleProperty, "IsSplitTransactions");
            serialGrid.Children.Add(percentEntry, 0, 2);

            var headerGrid = new Grid { Padding = new Thickness(0, 0, 0, 0) };
            headerGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(110) });
            headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // Pallet details take the remaining width, and the serial column is fixed at 100.
            headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
            headerGrid.Children.Add(palletInfoGrid, 0, 0);
            headerGrid.Children.Add(serialGrid, 1, 0);

            // Carton list
            var cartonsGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
            cartonsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            cartonsGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
            cartonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var cartonsCaption = new Label
            {
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            cartonsCaption.SetBinding(Label.TextProperty, "ListOfCartonsLabel");
            cartonsGrid.Children.Add(cartonsCaption, 0, 0);

            // The swipe template is stored in the RightSwipeTemplate property and also handed to
            // the list below.
            RightSwipeTemplate = new DataTemplate(new RightSwipeTemplateLoader { root = this }.LoadDataTemplate);

            // AllowSwiping enables the right swipe template on each row, and AutoFitMode.Height
            // sizes each row to its content.
            productItems = new SfListView
            {
                AllowSwiping = true,
                AutoFitMode = AutoFitMode.Height,
                HeaderTemplate = new DataTemplate(new ListHeaderTemplateLoader { root = this }.LoadDataTemplate),
                ItemTemplate = new DataTemplate(new ListItemTemplateLoader { root = this }.LoadDataTemplate),
                RightSwipeTemplate = RightSwipeTemplate
            };
            // Rows, the header and the swipe view are all produced by loaders rooted at this page.
            // The row items come from ProductList.
            productItems.SetBinding(SfListView.ItemsSourceProperty, "ProductList");

            var listLayout = new StackLayout { VerticalOptions = LayoutOptions.CenterAndExpand };
            listLayout.Children.Add(productItems);
            cartonsGrid.Children.Add(listLayout, 0, 1);

            // Totals
            var totalsGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            totalsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            totalsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(60) });
            totalsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            totalsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // The two fixed columns are 60 and 90 wide, and the two star columns split the rest
            // equally between the count and the weight caption.
            totalsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });

            var totalCaption = new Label
            {
                Text = "Total: ",
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            totalsGrid.Children.Add(totalCaption, 0, 0);

            lblTotalCartons = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            lblTotalCartons.SetBinding(Label.TextProperty, "TotalCartons");
            totalsGrid.Children.Add(lblTotalCartons, 1, 0);

            var weightCaption = new Label
            {
                Text = "Weight: ",
                Style = (Style)Application.Current.Resources["LabelBoldStyle"],
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            totalsGrid.Children.Add(weightCaption, 2, 0);

            lblTotalWeight = new Label { HorizontalOptions = LayoutOptions.StartAndExpand };
            // The weight always shows three decimals, so 12.5 displays as "12.500".
            lblTotalWeight.SetBinding(Label.TextProperty, "TotalWeight", stringFormat: "{0:F3}");
            totalsGrid.Children.Add(lblTotalWeight, 3, 0);

            // Actions
            var buttonsGrid = new Grid { Padding = new Thickness(5, 10, 5, 5) };
            buttonsGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
            buttonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            buttonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            butComplete = new Button { Text = "Complete" };
            butComplete.SetBinding(Button.CommandProperty, "CompletePallet");
            // The column span is bound, so the view model can set CompleteCol to 2 to stretch
            // Complete across both columns over the Print Label slot.
            butComplete.SetBinding(Grid.ColumnSpanProperty, "CompleteCol");
            buttonsGrid.Children.Add(butComplete, 0, 0);

            butPrintLabel = new Button { Text = "Print Label" };
            butPrintLabel.SetBinding(Button.CommandProperty, "PrintLabel");
            // Print Label's visibility is bound separately from Complete's span, so the two values
            // should be kept consistent in the view model.
            butPrintLabel.SetBinding(VisualElement.IsVisibleProperty, "IsPrintLabel");
            buttonsGrid.Children.Add(butPrintLabel, 1, 0);

            // HeightRequest of 300 gives the stack a base height, and FillAndExpand lets it grow
            // to the available space.
            var mainLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HeightRequest = 300,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            mainLayout.Children.Add(headerGrid);
            mainLayout.Children.Add(cartonsGrid);
            mainLayout.Children.Add(totalsGrid);
            mainLayout.Children.Add(buttonsGrid);

            // Putting the stacked sections in a scroll view lets them scroll on screens too short
            // to show everything at once.
            var scrollView = new ScrollView
            {
                BackgroundColor = Color.Transparent,
                Content = mainLayout
            };

            var contentGrid = new Grid
            {
                RowSpacing = 0,
                ColumnSpacing = 0,
                Padding = new Thickness(0)
            };
            contentGrid.Children.Add(scrollView);

            // The whole form becomes the popup layout's content, so the popup opens over the page
            // rather than replacing it.
            popup.Content = contentGrid;

            var rootGrid = new Grid();
            rootGrid.Children.Add(popup);
            rootGrid.Children.Add(new Controls.Loading());

            // Content is assigned last, after the full tree and all bindings are in place.
            Content = rootGrid;
        }
    }
}
