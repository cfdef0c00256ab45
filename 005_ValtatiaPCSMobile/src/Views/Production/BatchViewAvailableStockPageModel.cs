/*
 * Shows the stock batches still available for one product and lets the user send a chosen batch
 * back, start creating temporary stock, or write a batch off to waste. Init or ReverseInit
 * receives a Product, and PopulateForm stores it, which also rebuilds ProductDetails, then loads
 * AvailableStock from SQL Server by its product code. Select pops back with SelectedStock,
 * StockCreate pushes StockAddEditPageModel with SelectedProduct, and Waste writes three records
 * over one connection. Each command turns off its own CanExecute flag while it runs and turns it
 * back on in finally, and every error goes to ManageExceptions.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Plugin.Settings;
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    public class BatchViewAvailableStockPageModel : BasePageModel
    {

        #region Variables

        /// <summary>
        /// The product whose stock is listed; assigning it through SelectedProduct also rewrites
        /// ProductDetails.
        /// </summary>
        private Product m_pSelectedProduct = null;
        private string m_strProductDetails = string.Empty;


        /// <summary>
        /// Holds an empty list until PopulateForm replaces it, so the bound list never starts as
        /// null.
        /// </summary>
        private List<xStock> m_lstAvailableStock = new List<xStock>();
        
        /// <summary>
        /// The batch picked in the list; while it is null, Select pops with null and Waste does
        /// nothing.
        /// </summary>
        private xStock m_xsSelectedStock = null;
        
        /// <summary>
        /// Each flag backs the CanExecute predicate of one command, wired in the constructor, and
        /// is false while that command runs so controls bound to it are disabled.
        /// </summary>
        private Boolean m_blnSelectCommandChangeCanExecute = true;
        private Boolean m_blnStockCreateCommandChangeCanExecute = true;
        private Boolean m_blnWasteCommandChangeCanExecute = true;

        #endregion

        #region Properties
        public Product SelectedProduct
        {
            get
            {
                return m_pSelectedProduct;
            }

            set
            {
                m_pSelectedProduct = value;

                // For example, code A1 with description Flour gives "Code : A1 - Flour"; a null
                // product gives just "Code :".
                if (m_pSelectedProduct != null)
                {
                    ProductDetails = "Code : " + m_pSelectedProduct.ProductCode + " - " + m_pSelectedProduct.ProductDescription;
                }
                else
                {
                    ProductDetails = "Code :";
                }

                // ProductDetails has already raised its own change notification by this point.
                RaisePropertyChanged(nameof(SelectedProduct));
            }
        }

        public string ProductDetails
        {
            get
            {
                return m_strProductDetails;
            }
            set
            {
                m_strProductDetails = value;

                RaisePropertyChanged(nameof(ProductDetails));
            }
        }

        public List<xStock> AvailableStock
        {
            get
            {
                return m_lstAvailableStock;
            }
            // The list is not observable, so only assigning a new list through this setter updates
            // the view; adding items in place would not.
            set
            {
                m_lstAvailableStock = value;

                RaisePropertyChanged(nameof(AvailableStock));
            }
        }

        public xStock SelectedStock
        {
            get
            {
                return m_xsSelectedStock;
            }
            set
            {
                m_xsSelectedStock = value;

                RaisePropertyChanged(nameof(SelectedStock));
            }
        }
        #endregion

        #region Commands

        public Command SelectCommand { get; }
        /// <summary>
        /// Hands SelectedStock back to the page model below this one as returned data.
        /// </summary>
        private async void Select()
        {
            m_blnSelectCommandChangeCanExecute = false;
            // ChangeCanExecute must follow the flag change so bound controls query the predicate
            // again.
            SelectCommand.ChangeCanExecute();

            try
            {
                await CoreMethods.PopPageModel(SelectedStock);
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnSelectCommandChangeCanExecute = true;
                SelectCommand.ChangeCanExecute();
            }
        }

        public Command StockCreateCommand { get; }
        /// <summary>
        /// Asks for confirmation and only on Yes opens StockAddEditPageModel, passing
        /// SelectedProduct as its init data.
        /// </summary>
        private async void StockCreate()
        {
            m_blnStockCreateCommandChangeCanExecute = false;
            StockCreateCommand.ChangeCanExecute();

            try
            {
                if (await Alert("Create Stock", "Do you want to create temporary stock?", "Yes", "No"))
                {
                    await CoreMethods.PushPageModel<StockAddEditPageModel>(SelectedProduct);
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnStockCreateCommandChangeCanExecute = true;
                StockCreateCommand.ChangeCanExecute();
            }
        }

        public Command WasteCommand { get; }
        /// <summary>
        /// Writes the unused remainder of SelectedStock off to waste after the user confirms.
        /// </summary>
        private async void Waste()
        {
            m_blnWasteCommandChangeCanExecute = false;
            WasteCommand.ChangeCanExecute();

            try
            {
                if (SelectedStock != null)
                {
                    // Copied out before the prompt, because the prompt text needs the batch name.
                    string strStockBatch = SelectedStock.StockBatch;

                    if (await Alert("Dispose batch to waste..", "Are you sure you want to dispose batch " + strStockBatch, "OK", "CANCEL"))
                    {
                        // Only the unused part of the batch is wasted. For example, weight 12.5
                        // with 4.0 used gives 8.5, and qty 10 with 3 used gives 7. The batch is
                        // then marked as wholly used.
                        decimal decWgt = SelectedStock.StockWeight - SelectedStock.StockWeightUsed;
                        decimal decQty = SelectedStock.StockQty - SelectedStock.StockQtyUsed;
                        decimal decWgtUsed = SelectedStock.StockWeight;
                        decimal decQtyUsed = SelectedStock.StockQty;
                        string strProductCode = SelectedStock.ProductCode;
                        // Identifies the stock row that the update below changes.
                        Guid gStockID = SelectedStock.StockID;

                        var xProd = App.Database.GetProductByCode(strProductCode);
                        // A product missing from the local database stops the method with an
                        // AlertException before any SQL Server write.
                        if (xProd == null)
                        {
                            throw new AlertException(string.Format("Product Code ({0}) could not be found!", strProductCode));
                        }
                        string strProductEAN = xProd.ProductEANBarcode;
                        // The product type is found by the name Waste in the local database and is
                        // passed to the sub-operation insert.
                        int intProductTypeID = App.Database.GetProductTypeID("Waste");

                        using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            await scConnection.OpenAsync();

                            // The three writes run in turn on one open connection, and each is
                            // awaited before the next one starts.
                            await Databases.SQLServer.DBSQLSubOperation.InsertAsync(scConnection, decWgt, decQty, intProductTypeID, 0, strProductEAN, strProductCode);
                            await Databases.SQLServer.DBSQLXStock.UpdateAsync(scConnection, gStockID,
                                                                                                new SqlParameter("@StockWeightUsed", decWgtUsed),
                                                                                                new SqlParameter("@StockQtyUsed", decQtyUsed)
                                                                                                );

                            // The quantity comes before the weight here, which is the reverse of
                            // the sub-operation insert above.
                            await xStockTransactions.InsertAsync(scConnection, Guid.Empty, DateTime.Now, decQty, decWgt, "Waste", null, null, null, null);

                            scConnection.Close();

                        }
                    }
                }

            }
            catch(Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnWasteCommandChangeCanExecute = true;
                WasteCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// The commands are get-only, so they are created once here, each bound to its method and
        /// its flag.
        /// </summary>
        public BatchViewAvailableStockPageModel()
        {
            SelectCommand = new Command(Select, () => { return m_blnSelectCommandChangeCanExecute; });
            StockCreateCommand = new Command(StockCreate, () => { return m_blnStockCreateCommandChangeCanExecute; });
            WasteCommand = new Command(Waste, () => { return m_blnWasteCommandChangeCanExecute; });
        }

        #endregion

        #region Methods

        /// <summary>
        /// Only init data that is a Product loads the form; null or any other type leaves the page
        /// empty.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                var xProduct = initData as Product;
                if (xProduct != null)
                {
                    PopulateForm(xProduct);
                }

            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }

        }

        /// <summary>
        /// Reloads the form when a page popped off the stack returns a Product, for example after
        /// stock is created; any other returned data is ignored.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {
                var xProduct = returnedData as Product;
                if (xProduct != null)
                {
                    PopulateForm(xProduct);
                }

            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
        }



        /// <summary>
        /// This method is async void, so its callers' try blocks cannot catch its exceptions, and
        /// it handles them itself.
        /// </summary>
        private async void PopulateForm(Product pProduct)
        {
            try
            {
                await ScreenLoading("Loading...");

                SelectedProduct = pProduct;

                // The callers never pass null, but the check keeps a null product from running a
                // query.
                if (SelectedProduct != null)
                {
                    using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        AvailableStock = await xStock.GetAvailableStock(scConnection, SelectedProduct.ProductCode);

                        scConnection.Close();
                    }
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                // Runs even when the load fails, so the loading screen opened by ScreenLoading is
                // always closed.
                ScreenFinished();
            }
        }
    }
    #endregion
}
