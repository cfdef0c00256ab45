/*
 * Code-behind for a list of printers shown in a Syncfusion data grid. Tapping a row selects that
 * row's printer: it is stored on the page model, its ID and an availability flag are written to
 * the shared AppSettings instance, and a confirmation alert is shown.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfDataGrid.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Enums;
using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Views.System
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PrintersPage : BaseScannerPage
    {
        public PrintersPage()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Casts BindingContext on each access; a context of another type throws
        /// InvalidCastException, and a null one yields null.
        /// </summary>
        public PrintersPageModel ViewModel
        {
            get
            {
                return (PrintersPageModel)BindingContext;
            }
        }
        private void SfDataGrid_SelectionChanged(object sender, GridSelectionChangedEventArgs e)
        {

        }

        /// <summary>
        /// Async void event handler, so the catch routes failures to the page model instead of
        /// letting them escape; taps without row data do nothing.
        /// </summary>
        private async void SfDataGrid_GridTapped(object sender, GridTappedEventArgs e)
        {
            try
            {
                if (e.RowData != null)
                {
                    ViewModel.Printer = (MobileLabelPrinter)e.RowData;
                    // Settings are written before the alert is awaited, so the choice is kept even
                    // if the alert fails.
                    AppSettings.Instance.MobileLabelPrinterID = (ViewModel.Printer).MobileLabelPrinterID;
                    AppSettings.Instance.MobilePrinterAvailable = true;
                    await DisplayAlert("Printer", "Printer: " + ViewModel.Printer.Name + " selected!", "Ok");
                }
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "An error has occured!", true);
            }
        }
    }
}
