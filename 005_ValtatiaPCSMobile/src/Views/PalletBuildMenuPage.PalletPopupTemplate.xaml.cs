/*
 * Builds in code the content of a pallet popup with two stacked sections: one for starting a new
 * pallet and one for picking an incomplete pallet to continue. Each section's visibility is bound
 * to its own flag on the binding context, so the bound object decides which one shows. Field
 * values and both OK buttons bind to properties and commands by name. Cancel, focus, text-change
 * and item-tap events go to the page's own handlers. The named controls are registered in a fresh
 * name scope on the root so they can be looked up by name.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Plugin.SimpleAudioPlayer;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        /// <summary>
        /// Looks in the page's own resources first and falls back to the application's dictionary.
        /// A key found in neither makes the application indexer throw, and a value that is not a
        /// Style fails the cast.
        /// </summary>
        private Style GetStyle(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Style)value;
            return (Style)Application.Current.Resources[key];
        }

        /// <summary>
        /// Gives every caption the same bold style and start alignment; callers set vertical
        /// alignment themselves where a row needs it.
        /// </summary>
        private Label CreateBoldLabel(string text)
        {
            return new Label
            {
                Text = text,
                Style = GetStyle("LabelBoldStyle"),
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
        }

        /// <summary>
        /// Each call builds a brand-new tree and subscribes the page's handlers to the new
        /// controls, so every instance returned has its own wiring.
        /// </summary>
        private object LoadPalletPopupTemplate()
        {
            // New pallet section
            var newPalletGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            // Four auto-height rows, one per caption/value pair: date, operator, location and note
            // in that order; the grid positions below depend on this order.
            newPalletGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newPalletGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newPalletGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            newPalletGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // Captions sit in a fixed 90-unit first column and values take the remaining width.
            newPalletGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
            newPalletGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var dateLabel = CreateBoldLabel("Date:");
            dateLabel.VerticalOptions = LayoutOptions.Center;
            newPalletGrid.Children.Add(dateLabel, 0, 0);

            var lblDate = new Label
            {
                StyleId = "lblDate",
                HorizontalOptions = LayoutOptions.StartAndExpand,
                VerticalOptions = LayoutOptions.Center
            };
            // The format shows the day, then the month, then the four-digit year, separated by
            // slashes; any time part of PalletTimestamp is dropped.
            lblDate.SetBinding(Label.TextProperty, new Binding("PalletTimestamp", stringFormat: "{0:dd/MM/yyyy}"));
            newPalletGrid.Children.Add(lblDate, 1, 0);

            var operatorLabel = CreateBoldLabel("Operator:");
            operatorLabel.VerticalOptions = LayoutOptions.Center;
            newPalletGrid.Children.Add(operatorLabel, 0, 1);

            var operatorName = new Label
            {
                HorizontalOptions = LayoutOptions.StartAndExpand,
                VerticalOptions = LayoutOptions.Center
            };
            operatorName.SetBinding(Label.TextProperty, "OperatorName");
            newPalletGrid.Children.Add(operatorName, 1, 1);

            var locationLabel = CreateBoldLabel("Location:");
            locationLabel.VerticalOptions = LayoutOptions.Center;
            newPalletGrid.Children.Add(locationLabel, 0, 2);

            // Each item in PalletLocations is shown by its PalletLocationDescription, and the
            // chosen item is written back to SelectedLocation.
            var pkrLocation = new Picker
            {
                StyleId = "pkrLocation",
                VerticalOptions = LayoutOptions.Center,
                ItemDisplayBinding = new Binding("PalletLocationDescription")
            };
            pkrLocation.SetBinding(Picker.ItemsSourceProperty, "PalletLocations");
            pkrLocation.SetBinding(Picker.SelectedItemProperty, "SelectedLocation");
            // Focusing the picker also raises the page's PkrLocation_Focused handler.
            pkrLocation.Focused += PkrLocation_Focused;
            newPalletGrid.Children.Add(pkrLocation, 1, 2);

            var noteLabel = CreateBoldLabel("Note:");
            noteLabel.VerticalOptions = LayoutOptions.Center;
            newPalletGrid.Children.Add(noteLabel, 0, 3);

            var txtPalletNote = new Entry
            {
                StyleId = "txtPalletNote",
                Keyboard = Keyboard.Plain,
                VerticalOptions = LayoutOptions.Center
            };
            txtPalletNote.SetBinding(Entry.TextProperty, "PalletNote");
            txtPalletNote.Focused += Entry_Focused;
            newPalletGrid.Children.Add(txtPalletNote, 1, 3);

            // EndAndExpand pushes the button row to the bottom of the new-pallet section, below
            // the 20-unit top padding.
            var newPalletButtons = new Grid
            {
                Padding = new Thickness(0, 20, 0, 0),
                VerticalOptions = LayoutOptions.EndAndExpand
            };
            newPalletButtons.RowDefinitions.Add(new RowDefinition { Height = new GridLength(70) });

            // Both sections' Cancel buttons share ButCancel_Clicked, while each OK button runs a
            // different bound command.
            var butCancelNewPallet = new Button { StyleId = "butCancelNewPallet", Text = "Cancel" };
            butCancelNewPallet.Clicked += ButCancel_Clicked;
            newPalletButtons.Children.Add(butCancelNewPallet, 0, 0);

            var butNewPalletOk = new Button { Text = "OK" };
            butNewPalletOk.SetBinding(Button.CommandProperty, "NewPalletCommand");
            newPalletButtons.Children.Add(butNewPalletOk, 1, 0);

            var newPalletLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            // Only the bound IsPopupNewPallet flag controls this section. If it and
            // IsPopupContinuePallet are both true, both sections appear stacked in the root.
            newPalletLayout.SetBinding(VisualElement.IsVisibleProperty, "IsPopupNewPallet");
            newPalletLayout.Children.Add(newPalletGrid);
            newPalletLayout.Children.Add(newPalletButtons);

            // Continue pallet section
            var palletNoGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            palletNoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            // Uses a numeric keyboard with a placeholder prompt. Typed text is bound to
            // SelectedPalletNo and also raises Entry_TextChanged on every change.
            var txtPalletNo = new Entry
            {
                StyleId = "txtPalletNo",
                Keyboard = Keyboard.Numeric,
                Placeholder = "Pallet ID"
            };
            txtPalletNo.SetBinding(Entry.TextProperty, "SelectedPalletNo");
            Grid.SetRow(txtPalletNo, 0);
            txtPalletNo.TextChanged += Entry_TextChanged;
            txtPalletNo.Focused += Entry_Focused;
            palletNoGrid.Children.Add(txtPalletNo);

            // A header row holds the caption and a star row below it holds the list, so the list
            // takes whatever height is left.
            var palletListGrid = new Grid { Padding = new Thickness(5, 5, 5, 5) };
            palletListGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            palletListGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
            palletListGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            palletListGrid.Children.Add(CreateBoldLabel("Incomplete Pallets:"), 0, 0);

            var listLayout = new StackLayout { VerticalOptions = LayoutOptions.CenterAndExpand };

            // Rows start at 60 units but grow to fit their content because of height auto-fit.
            // Swiping is off, and the header and row layouts come from the page's two template
            // builders.
            var palletItems = new SfListView
            {
                StyleId = "palletItems",
                AllowSwiping = false,
                ItemSize = 60d,
                AutoFitMode = AutoFitMode.Height,
                HeaderTemplate = CreatePalletHeaderTemplate(),
                ItemTemplate = CreatePalletItemTemplate()
            };
            // A tap on a row is handled by PalletItems_ItemTapped, separately from the pallet
            // number typed into the entry above.
            palletItems.ItemTapped += PalletItems_ItemTapped;
            palletItems.SetBinding(SfListView.ItemsSourceProperty, "PalletList");
            listLayout.Children.Add(palletItems);
            palletListGrid.Children.Add(listLayout, 0, 1);

            var continueButtons = new Grid
            {
                Padding = new Thickness(0, 0, 0, 0),
                VerticalOptions = LayoutOptions.End
            };
            continueButtons.RowDefinitions.Add(new RowDefinition { Height = new GridLength(70) });

            var butCancelContinuePallet = new Button { StyleId = "butCancelContinuePallet", Text = "Cancel" };
            butCancelContinuePallet.Clicked += ButCancel_Clicked;
            continueButtons.Children.Add(butCancelContinuePallet, 0, 0);

            var butContinueOk = new Button { Text = "OK" };
            // OK runs ContinuePalletCommand from the binding context; no click handler is attached
            // here.
            butContinueOk.SetBinding(Button.CommandProperty, "ContinuePalletCommand");
            continueButtons.Children.Add(butContinueOk, 1, 0);

            var continuePalletLayout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            // Orders the continue section as entry, then list, then buttons.
            continuePalletLayout.SetBinding(VisualElement.IsVisibleProperty, "IsPopupContinuePallet");
            continuePalletLayout.Children.Add(palletNoGrid);
            continuePalletLayout.Children.Add(palletListGrid);
            continuePalletLayout.Children.Add(continueButtons);

            // Both sections share one root, so whichever is visible fills the popup area.
            var root = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            root.Children.Add(newPalletLayout);
            root.Children.Add(continuePalletLayout);

            // Because the tree is not loaded from XAML, no names are registered automatically.
            // Registering them in a name scope attached to the root lets a name lookup from the
            // root or its descendants find these seven controls; controls left out of this list
            // can't be found that way.
            global::Xamarin.Forms.Internals.INameScope nameScope = new global::Xamarin.Forms.Internals.NameScope();
            global::Xamarin.Forms.Internals.NameScope.SetNameScope(root, nameScope);
            nameScope.RegisterName("lblDate", lblDate);
            nameScope.RegisterName("pkrLocation", pkrLocation);
            nameScope.RegisterName("txtPalletNote", txtPalletNote);
            nameScope.RegisterName("butCancelNewPallet", butCancelNewPallet);
            nameScope.RegisterName("txtPalletNo", txtPalletNo);
            nameScope.RegisterName("palletItems", palletItems);
            nameScope.RegisterName("butCancelContinuePallet", butCancelContinuePallet);

            return root;
        }
    }
}
