/*
 * Backs a screen that records a manual stock batch for one product. Init takes the product passed
 * in by navigation, looks up the "Batch Update" log type in the local database and fills in
 * default entry values. CreateCommand runs Create. Create checks the batch number, writes a stock
 * row and then a log row over one SQL Server connection, and pops back to the previous page with
 * the product. A can-execute flag keeps the command disabled while Create is running.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Production
{
    public partial class StockAddEditPageModel : ViewModels.BasePageModel
    {
        public StockAddEditPageModel()
        {
            m_cBatchNoColour = Color.White;
            // The command reads the flag on each check, so any change to the flag must be followed
            // by ChangeCanExecute for bound buttons to update.
            CreateCommand = new Command(Create, () => m_blnCreateCommandCanExecute);
        }

        public Product SelectedProduct
        {
            get { return m_pSelectedProduct; }
            set
            {
                m_pSelectedProduct = value;

                if (m_pSelectedProduct != null)
                {
                    ProductDetails = "Code : " + m_pSelectedProduct.ProductCode + " - " + m_pSelectedProduct.ProductDescription;
                }
                else
                {
                    ProductDetails = "Code :";
                }

                RaisePropertyChanged("SelectedProduct");
            }
        }

        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                // If initData is not a Product, the current selection is left unchanged.
                Product product = initData as Product;

                if (product != null) SelectedProduct = product;

                // If this lookup throws, the field keeps its initial 1602 and the defaults below
                // are not set.
                m_lngLogTypeBatchUpdate = App.Database.GetLogTypeID("Batch Update");

                // The batch number defaults to today's date as eight digits (year, month, day),
                // and the expiry date to the same time tomorrow.
                BatchNo = DateTime.Now.ToString("yyyyMMdd");
                ExpDate = DateTime.Now.AddDays(1);
                // This replaces the field's initial quantity of 1.
                Quantity = 0;
                Weight = 0.00m;
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, string.Empty);
            }
        }

        public string ProductDetails
        {
            get { return m_strProductDetails; }
            set
            {
                m_strProductDetails = value;
                RaisePropertyChanged("ProductDetails");
            }
        }

        public string BatchNo
        {
            get { return m_strBatchNo; }
            set
            {
                m_strBatchNo = value;
                RaisePropertyChanged("BatchNo");
            }
        }

        public DateTime ExpDate
        {
            get { return m_dtExpDate; }
            set
            {
                m_dtExpDate = value;
                RaisePropertyChanged("ExpDate");
            }
        }

        public int Quantity
        {
            get { return m_intQuantity; }
            set
            {
                m_intQuantity = value;
                RaisePropertyChanged("Quantity");
            }
        }

        public decimal Weight
        {
            get { return m_decWeight; }
            set
            {
                m_decWeight = value;
                RaisePropertyChanged("Weight");
            }
        }

        private Color m_cBatchNoColour;

        public Color BatchNoColour
        {
            get { return m_cBatchNoColour; }
            set
            {
                m_cBatchNoColour = value;
                RaisePropertyChanged("BatchNoColour");
            }
        }

        public Command CreateCommand { get; }

        private async void Create()
        {
            // The command is disabled before the first await, so repeated taps cannot start a
            // second insert.
            m_blnCreateCommandCanExecute = false;
            CreateCommand.ChangeCanExecute();

            try
            {
                await ScreenLoading("Loading...");
                // A blank batch number turns the field orange and returns early. The finally block
                // still re-enables the command and ends the loading screen.
                if (string.IsNullOrWhiteSpace(BatchNo))
                {
                    BatchNoColour = Color.Orange;
                    return;
                }

                BatchNoColour = Color.White;

                // A weight with no count is recorded as one item. For example, weight 2.5 with
                // quantity 0 (or -3) becomes quantity 1.
                if (Weight > 0.00m && Quantity <= 0) Quantity = 1;

                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    await xStock.InsertAsync(scConnection, ExpDate, DateTime.Now, 
                        "Manual Entry", BatchNo, SelectedProduct.ProductCode, Quantity, Weight, 0.00m, 0.00m, SelectedProduct.ProductEANBarcode);

                    // For batch B1, product P9, quantity 1 and weight 2.5, this gives "batch:B1
                    // prod:P9 recqty:1 recwgt:2.5".
                    string strLogText = $"batch:{BatchNo} prod:{SelectedProduct.ProductCode} recqty:{Quantity} recwgt:{Weight}";

                    await PCSLog.InsertAsync(scConnection, DateTime.Now, AppSettings.Instance.Operator.OperatorCode,
                        strLogText, m_lngLogTypeBatchUpdate);

                    scConnection.Close();
                }

                // The product is returned to the previous page model only after both inserts
                // finish without throwing.
                await CoreMethods.PopPageModel(SelectedProduct);
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, string.Empty);
            }
            finally
            {
                m_blnCreateCommandCanExecute = true;
                CreateCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        private bool m_blnCreateCommandCanExecute = true;

        /// <summary>
        /// Fallback log type used when Init does not reach its lookup.
        /// </summary>
        private long m_lngLogTypeBatchUpdate = 1602;
        private Product m_pSelectedProduct;
        private string m_strProductDetails = string.Empty;
        private string m_strBatchNo = string.Empty;
        private DateTime m_dtExpDate;
        private int m_intQuantity = 1;
        private decimal m_decWeight;
    }
}
