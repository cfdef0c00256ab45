/*
 * Code-behind for a page that shows order lines and credit lines in two data grids and sends the
 * user's picks to its view model. The constructor adds a Complete toolbar button and a quantity
 * total under each grid. A double tap sets the selected order or credit line and then calls Adjust
 * on the view model. A swipe only sets the selection, and a checked radio button sets the
 * selection mode.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Syncfusion.Data;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrderAdjustmentPage : BaseScannerPage
	{
        private ToolbarItem tBarComplete;

        public OrderAdjustmentPage()
		{
			InitializeComponent();

            tBarComplete = new ToolbarItem
            {
                Text = "Complete",
                IconImageSource = "ReportWithNumbersUpArrow64.png",
                Order = ToolbarItemOrder.Primary
            };
            // The binding path is resolved against the page's BindingContext, so SignCommand must
            // be a property of the view model that is set on the page.
            tBarComplete.SetBinding(ToolbarItem.CommandProperty, "SignCommand");
            ToolbarItems.Add(tBarComplete);

            TableSummary(dgOrders);
            TableSummary(dgCredits);
        }

        /// <summary>
        /// The cast needs BindingContext to be an OrderAdjustmentPageModel, and every handler below
        /// reads the view model through it.
        /// </summary>
        public OrderAdjustmentPageModel ViewModel => (OrderAdjustmentPageModel)BindingContext;

        private void dgOrders_GridDoubleTapped(object sender, GridDoubleTappedEventArgs e)
        {
            if (e.RowData is SMSOrderDetail orderDetail)
            {
                ViewModel.SelectedOrderDetail = orderDetail;
                // The selection is set before Adjust is called, so Adjust can read the line that
                // was tapped. Rows that are not SMSOrderDetail are ignored.
                ViewModel.Adjust();
            }
        }

        private void dgCredits_GridDoubleTapped(object sender, GridDoubleTappedEventArgs e)
        {
            if (e.RowData is SMSOrderDetail orderDetail)
            {
                ViewModel.SelectedCreditDetail = orderDetail;
                ViewModel.Adjust();
            }
        }

        private void RadioButton_CheckedChanged(object sender, CheckedChangedEventArgs e)
        {
            var radio = sender as RadioButton;
            // Checking one radio button also raises this event with false on the button that was
            // unchecked, so only the checked one updates the mode.
            if (e.Value)
            {
                // The mode is the button's displayed content as text, so the view model must match
                // on that exact text.
                ViewModel.SelectedMode = radio.Content.ToString();
            }
        }

        private void TableSummary(SfDataGrid dgDataGrid)
        {
            GridTableSummaryRow summaryRow = new GridTableSummaryRow();
            summaryRow.Title = "Total Qty:{TotalQty}";
            summaryRow.ShowSummaryInRow = true;
            summaryRow.Position = Position.Bottom;
            // This adds up OrderItemQuantity across the rows and shows the total with no decimals.
            // For example, 1000 and 250 show as "Total Qty:1,250" in an English culture.
            summaryRow.SummaryColumns.Add(new GridSummaryColumn() { Name = "TotalQty", MappingName = "OrderItemQuantity", Format = "{Sum:N0}", SummaryType = SummaryType.DoubleAggregate });
            dgDataGrid.TableSummaryRows.Add(summaryRow);
        }

        private void dgCredits_SwipeStarted(object sender, Syncfusion.SfDataGrid.XForms.SwipeStartedEventArgs e)
        {
            // If the row is not an SMSOrderDetail, the as cast yields null and clears the selected
            // credit.
            ViewModel.SelectedCreditDetail = e.RowData as SMSOrderDetail;
        }

        private void dgOrders_SwipeStarted(object sender, Syncfusion.SfDataGrid.XForms.SwipeStartedEventArgs e)
        {
            ViewModel.SelectedOrderDetail = e.RowData as SMSOrderDetail;
        }
    }
}
