/*
 * Code-behind for a batch picking page built on a scanner base page. It adds a Lookup toolbar
 * button bound to the view model's LookupCommand and passes quantity and weight entry events to
 * the view model's total recalculations. It also colours grid rows by pick progress and records
 * the index of the swiped ingredient. The entry and row-style handlers swallow any exception, so a
 * failed recalculation or style leaves the screen as it was.
 */
using System;
using System.Linq;

using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Models;

using Syncfusion.SfDataGrid.XForms;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchPickPage : BaseScannerPage
    {
        public BatchPickPage()
        {
            InitializeComponent();
            AddToolbarItem();
        }

        private void AddToolbarItem()
        {
            ToolbarItem lookupItem = new ToolbarItem()
            {
                Text = "Lookup",
                IconImageSource = "Find64.png",
                Order = ToolbarItemOrder.Primary
            };

            // The path is resolved against the item's binding context, so the view model is
            // expected to expose a LookupCommand.
            lookupItem.SetBinding(
                ToolbarItem.CommandProperty,
                "LookupCommand");

            this.ToolbarItems.Add(lookupItem);
        }

        public BatchPickPageModel ViewModel
        {
            // The cast is repeated on every access; it throws if BindingContext is some other
            // type.
            get { return (BatchPickPageModel)BindingContext; }
        }

        private void sdgBuildItems_GridTapped(object sender, GridTappedEventArgs e)
        {
        }

        /// <summary>
        /// Each keystroke in the quantity entry recalculates through LoadTotalQtyWgt, while
        /// LoadTotalWgt runs only when entry completes.
        /// </summary>
        private void eQty_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                ViewModel.LoadTotalQtyWgt();
            }
            catch (Exception)
            {
            }
        }

        private void eWgt_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                ViewModel.LoadTotalQty();
            }
            catch (Exception)
            {
            }
        }

        private void eQty_Completed(object sender, EventArgs e)
        {
            try
            {
                ViewModel.LoadTotalWgt();
            }
            catch (Exception)
            {
            }
        }

        private void sdgBuildItems_QueryRowStyle(object sender, QueryRowStyleEventArgs e)
        {
            try
            {
                // checking the type of row
                if (e.RowData is BatchProductTemplateItems recordBatchItem)
                {
                    // Both picked values must be positive before a row can turn blue; e.g.
                    // PickedWgt 5 of TotalWgt 5 with PickedQty 2 of 10 is blue, since either total
                    // reached is enough.
                    if (recordBatchItem.PickedWgt > 0 && recordBatchItem.PickedQty > 0)
                    {
                        if ((recordBatchItem.PickedWgt >= recordBatchItem.TotalWgt) // it has higher weight
                            || (recordBatchItem.PickedQty >= recordBatchItem.TotalQty)) // it has higher quantity
                        {
                            e.Style.BackgroundColor = Color.Blue;
                            e.Style.ForegroundColor = Color.White;
                        }
                        else // it is still lower
                        {
                            e.Style.BackgroundColor = Color.White;
                            e.Style.ForegroundColor = Color.Black;
                        }
                    }
                    else // default is white
                    {
                        e.Style.BackgroundColor = Color.White;
                        e.Style.ForegroundColor = Color.Black;
                    }
                }

                // Set for every row, including rows that aren't BatchProductTemplateItems and keep
                // their existing style.
                e.Handled = true;
            }
            catch (Exception)
            {
            }
        }

        private void lvIngredients_SwipeEnded(object sender, Syncfusion.ListView.XForms.SwipeEndedEventArgs e)
        {
            // Unlike the other handlers this has no try block, so a missing view model throws
            // here.
            ViewModel.ItemIndex = e.ItemIndex;
        }
    }
}
