/*
 * Builds the pallet build screen by keeping the XAML-loaded popup panels and then building the
 * rest of the page in code, with small loader classes supplying popup, header, item and swipe
 * templates. Event handlers pass user input to the page model behind BindingContext. The focused
 * entry is recorded in the model so that the popup buttons can unfocus it later.
 */
using System;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        public PalletBuildPage()
        {
            // The XAML holds the popup's panels (serial, transactions, non-traceable); the code UI
            // builds the page around them.
            InitializeComponent();
            // Content is read right after the XAML loads and before InitializeCodeComponent runs,
            // so the popup keeps the XAML panels and not whatever Content holds later.
            m_vwPopupContent = Content;
            InitializeCodeComponent();
            AddToolbarItem();

            // Only one specific customization value gives the alternate title; every other value
            // falls back to the default.
            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                this.Title = "Production";
            }
            else
            {            
                this.Title = "Pallet Build";
            }

            productItems.SwipeEnded += (s, e) =>
                {
                    // Records which row was swiped so that model commands know the target item.
                    ViewModel.ItemIndex = e.ItemIndex;
                };
        }

        #region Properties

        public PalletBuildPageModel ViewModel
        {
            // A plain cast returns null while BindingContext is unset and throws if it holds
            // another type.
            get { return (PalletBuildPageModel)BindingContext; }
        }

        #endregion

        #region Fields

        private View m_vwPopupContent;
        private SfPopupLayout popup;
        private Label lblPalletLocation;
        private Label lblPalletNo;
        private Label lblPalletNote;
        private Label lblTotalCartons;
        private Label lblTotalWeight;
        private SfListView productItems;
        private DataTemplate RightSwipeTemplate;
        private Button butComplete;
        private Button butPrintLabel;

        #endregion

        #region Template loaders

        /// <summary>
        /// Each loader keeps a back reference to the page and builds its content on request from
        /// that page's members.
        /// </summary>
        private class PopupContentTemplateLoader
        {
            public PalletBuildPage root;

            public object LoadDataTemplate() => root.m_vwPopupContent;
        }

        private class ListHeaderTemplateLoader
        {
            public PalletBuildPage root;

            public object LoadDataTemplate() => root.CreateHeaderTemplate().CreateContent();
        }

        private class ListItemTemplateLoader
        {
            public PalletBuildPage root;

            public object LoadDataTemplate() => root.LoadPalletItemTemplate();
        }

        private class RightSwipeTemplateLoader
        {
            public PalletBuildPage root;

            public object LoadDataTemplate() => root.CreateDeleteProductTemplate().CreateContent();
        }

        #endregion

        #region Methods

        private void AddToolbarItem()
        {
            // Edit takes priority, so at most one item is added. When both settings are on, Clear
            // All never appears, and when both are off the toolbar gets nothing.
            if (AppSettings.Instance.AllowPalletBuildEditManually)
            {
                var editItem = new ToolbarItem //declaring a New toolbar item
                {
                    Text = "Edit",
                    IconImageSource = "Edit128.png",
                    Order = ToolbarItemOrder.Secondary,
                };

                // The binding is by command name, so it resolves against whatever model
                // BindingContext holds.
                editItem.SetBinding(ToolbarItem.CommandProperty, "EditPalletCommand"); // prepare to bind with xaml's button(share commun ViewModel)
                this.ToolbarItems.Add(editItem);
            }
            else if (AppSettings.Instance.AllowClearAllPalletCartons)
            {
                var clearItem = new ToolbarItem //declaring a New toolbar item
                {
                    Text = "Clear All",
                    IconImageSource = "Delete.png",
                    Order = ToolbarItemOrder.Secondary,
                };

                clearItem.SetBinding(ToolbarItem.CommandProperty, "ClearAllCommand"); // prepare to bind with xaml's button(share commun ViewModel)
                this.ToolbarItems.Add(clearItem);
            }
        }

        private void butFindSerial_Clicked(object sender, EventArgs e)
        {
            ViewModel.ShowPopup(1);

            // SelectedEntry stays null until an entry has raised its focus handler.
            if (ViewModel.SelectedEntry != null)
            {
                ViewModel.SelectedEntry.Unfocus();
            }
        }

        private void butCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;

            if (ViewModel.SelectedEntry != null)
            {
                ViewModel.SelectedEntry.Unfocus();
            }
        }

        private void Entry_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Runs on every keystroke, so SerialNo always matches the entry's current text.
            ViewModel.SerialNo = e.NewTextValue;
        }

        private void SelectEntry_Focused(Entry sender, FocusEventArgs e)
        {
            ViewModel.SelectedEntry = sender;
        }

        #endregion
    }
}
