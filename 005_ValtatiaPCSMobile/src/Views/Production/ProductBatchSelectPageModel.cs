/*
 * Shows and picks production batches for one product template, for a Xamarin.Forms page. Init
 * receives the template ID and calls Populate. Populate runs GetProductBatches over a date window
 * and an optional batch number. It assigns the rows to Batches, whose setter also builds the
 * ProductDetails header. Select looks up the chosen row's batch and pops it back to the previous
 * page model. New opens a popup; its OK handler inserts a batch, reads it back and pops it the
 * same way. The BatchNumber setter keeps m_lngBatchID in step, and the next search reads that
 * field.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Production
{
    public class ProductBatchSelectPageModel : BasePageModel
    {
        #region Class

        /// <summary>
        /// One row of the batch search result. Each row is a batch built from the template, with
        /// the date of its first build.
        /// </summary>
        public class ProductBatch : DataModel
        {
            public DateTime BatchBuildDate { get; set; }
            public string fldBatchProductTemplateProductCode { get; set; }
            public string fldBatchProductTemplateName { get; set; }
            /// <summary>
            /// Filled from BatchBuildProducts.fldBatchNo, which joins to Batch.fldBatchID. So this
            /// holds the batch's ID key, while fldBatchNo below holds the batch number.
            /// </summary>
            public string BatchID { get; set; }
            public Int64 fldBatchNo { get; set; }
            public string fldBatchDescription { get; set; }

            #region Constructor

            public ProductBatch() { }

            /// <summary>
            /// Passes the row to SetProperties, which fills this row's properties from the query's
            /// columns.
            /// </summary>
            public ProductBatch(global::System.Data.DataRow drRow)
            {
                SetProperties(drRow);
            }

            #endregion
            #region Methods

            public static async Task<List<ProductBatch>> GetProductBatches(Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlConnection scConnection, Int32 intBatchProductTemplateID, DateTime dtStartDate, DateTime dtEndDate, Int64 lngBatchID = 0)
            {
                List<ProductBatch> lstProductBatches = new List<ProductBatch>();
                String strSQL;

                if (lngBatchID < 1)
                {
                    // Rows are grouped per batch, so MIN(BatchBuildDate) is that batch's first
                    // build. HAVING filters on that first date. Only the date parts of the two
                    // dates are used, and the window runs from 00:00:00 on the start day to
                    // 23:59:59 on the end day. A batch first built on the end day is therefore
                    // included.
                    strSQL = "SELECT MIN(BatchBuildProducts.BatchBuildDate) AS BatchBuildDate, BatchProductTemplate.fldBatchProductTemplateProductCode, " +
                    "BatchProductTemplate.fldBatchProductTemplateName, BatchBuildProducts.fldBatchNo AS BatchID, Batch.fldBatchNo, Batch.fldBatchDescription " +
                    "FROM BatchBuildProducts INNER JOIN BatchProductTemplate ON BatchBuildProducts.fldBatchProductTemplateID = BatchProductTemplate.fldBatchProductTemplateID " +
                    "INNER JOIN Batch ON BatchBuildProducts.fldBatchNo = Batch.fldBatchID " +
                    "WHERE (BatchProductTemplate.fldBatchProductTemplateID = @fldBatchProductTemplateID) " +
                    "GROUP BY BatchProductTemplate.fldBatchProductTemplateProductCode, BatchProductTemplate.fldBatchProductTemplateName, BatchBuildProducts.fldBatchNo, " +
                    "Batch.fldBatchNo, Batch.fldBatchDescription " +
                    String.Format("HAVING (MIN(BatchBuildProducts.BatchBuildDate) BETWEEN CONVERT(DATETIME, '{0:yyyy-MM-dd} 00:00:00', 102) AND CONVERT(DATETIME, '{1:yyyy-MM-dd} 23:59:59', 102)) AND (Batch.fldBatchNo >= @fldBatchNo) ", dtStartDate, dtEndDate) +
                    "ORDER BY BatchBuildDate";
                }
                else
                {
                    strSQL = "SELECT MIN(BatchBuildProducts.BatchBuildDate) AS BatchBuildDate, BatchProductTemplate.fldBatchProductTemplateProductCode, " +
                    "BatchProductTemplate.fldBatchProductTemplateName, BatchBuildProducts.fldBatchNo AS BatchID, Batch.fldBatchNo, Batch.fldBatchDescription " +
                    "FROM BatchBuildProducts INNER JOIN " +
                    "BatchProductTemplate ON BatchBuildProducts.fldBatchProductTemplateID = BatchProductTemplate.fldBatchProductTemplateID INNER JOIN " +
                    "Batch ON BatchBuildProducts.fldBatchNo = Batch.fldBatchID " +
                    "WHERE (BatchProductTemplate.fldBatchProductTemplateID = @fldBatchProductTemplateID) " +
                    "GROUP BY BatchProductTemplate.fldBatchProductTemplateProductCode, BatchProductTemplate.fldBatchProductTemplateName, BatchBuildProducts.fldBatchNo, " +
                    "Batch.fldBatchNo, Batch.fldBatchDescription " +
                    String.Format("HAVING (MIN(BatchBuildProducts.BatchBuildDate) BETWEEN CONVERT(DATETIME, '{0:yyyy-MM-dd} 00:00:00', 102) AND CONVERT(DATETIME, '{1:yyyy-MM-dd} 23:59:59', 102)) AND (Batch.fldBatchNo = @fldBatchNo) ", dtStartDate, dtEndDate) +
                    "ORDER BY BatchBuildDate";
                }

                // Both parameters are always sent, even when the batch filter is only a lower
                // bound. Results come back in first-build order.
                foreach (global::System.Data.DataRow drRow in (await GetDataTable(scConnection, strSQL, new SqlParameter("@fldBatchProductTemplateID", intBatchProductTemplateID), new SqlParameter("@fldBatchNo", lngBatchID))).Rows)
                {
                    lstProductBatches.Add(new ProductBatch(drRow));
                }

                return lstProductBatches;
            }

            #endregion
        }
    

        #endregion
        #region Properties

        private List<ProductBatch> m_lstBatches = new List<ProductBatch>();
        /// <summary>
        /// The setter derives the header from the first row, for example "Code : P100 - Widget". An
        /// empty list leaves the previous header unchanged. The value must not be null, because
        /// Count is read at once.
        /// </summary>
        public List<ProductBatch> Batches
        {
            get
            {
                return m_lstBatches;
            }
            set
            {
                m_lstBatches = value;
                if (m_lstBatches.Count > 0)
                {
                    ProductDetails = "Code : " + m_lstBatches[0].fldBatchProductTemplateProductCode + " - " + m_lstBatches[0].fldBatchProductTemplateName;
                }
                RaisePropertyChanged("Batches");
            }
        }

        private ProductBatch m_pbSelectedItem;
        public ProductBatch SelectedItem
        {
            get { return m_pbSelectedItem; }
            set
            {
                m_pbSelectedItem = value;
                RaisePropertyChanged("SelectedItem");
            }
        }

        /// <summary>
        /// Starts as the bare label until a non-empty result arrives.
        /// </summary>
        private String m_strProductDetails = "Code : ";
        public String ProductDetails
        {
            get { return m_strProductDetails; }
            set
            {
                m_strProductDetails = value;
                RaisePropertyChanged("ProductDetails");
            }
        }

        private String m_strBatchNumber = String.Empty;
        /// <summary>
        /// Blank or whitespace input stores -1, so the next search uses the lower-bound query and
        /// matches batch numbers of -1 and above. Other input is converted with
        /// Converters.ConvertToLong, and the search then needs an exact match.
        /// </summary>
        public String BatchNumber
        {
            get { return m_strBatchNumber; }
            set
            {
                m_strBatchNumber = value;
                if (!String.IsNullOrWhiteSpace(m_strBatchNumber))
                {
                    m_lngBatchID = Converters.ConvertToLong(m_strBatchNumber);
                }
                else
                {
                    m_lngBatchID = -1;
                }
                RaisePropertyChanged("BatchNumber");
            }
        }
        /// <summary>
        /// Set only by Init. It stays 0 if the page was opened without an Int32.
        /// </summary>
        private Int32 m_intBatchProductTemplateID;
        /// <summary>
        /// Starts at 0, so the first load lists all batches numbered 0 and above.
        /// </summary>
        private Int64 m_lngBatchID;

        /// <summary>
        /// Default window is the ten days before the model was created, up to that moment.
        /// </summary>
        private DateTime m_dtStartDate = DateTime.Now.AddDays(-10);
        public DateTime StartDate
        {
            get { return m_dtStartDate; }
            set
            {
                m_dtStartDate = value;
                RaisePropertyChanged("StartDate");
            }
        }

        private DateTime m_dtEndDate = DateTime.Now;
        public DateTime EndDate
        {
            get { return m_dtEndDate; }
            set
            {
                m_dtEndDate = value;
                RaisePropertyChanged("EndDate");
            }
        }

        /// <summary>
        /// Bound to the new-batch popup's visibility; New sets it and the popup handlers clear it.
        /// </summary>
        private Boolean m_blnIsNewBatchPopup = false;
        public Boolean IsNewBatchPopup
        {
            get { return m_blnIsNewBatchPopup; }
            set
            {
                m_blnIsNewBatchPopup = value;
                RaisePropertyChanged("IsNewBatchPopup");
            }
        }

        private String m_strNewBatchNo = String.Empty;
        public String NewBatchNo
        {
            get { return m_strNewBatchNo; }
            set
            {
                m_strNewBatchNo = value;
                RaisePropertyChanged("NewBatchNo");
            }
        }

        private String m_strNewBatchDescription = String.Empty;
        public String NewBatchDescription
        {
            get { return m_strNewBatchDescription; }
            set
            {
                m_strNewBatchDescription = value;
                RaisePropertyChanged("NewBatchDescription");
            }
        }

        private Int64 m_lngNewBatchID = -1;
        public Int64 NewBatchID
        {
            get { return m_lngNewBatchID; }
            set
            {
                m_lngNewBatchID = value;
                RaisePropertyChanged("NewBatchID");
            }
        }

        #endregion
        #region NewBatchPopupCancel

        public global::Xamarin.Forms.Command NewBatchPopupCancelCommand
        {
            get;
        }
    
        private void NewBatchPopupCancel()
        {
            IsNewBatchPopup = false;
        }

        #endregion
        #region NewBatchPopupOk

        public Command NewBatchPopupOkCommand
        {
            get;
            set;
        }

        /// <summary>
        /// Numbers below zero are rejected before anything is written. InsertAsync returns the new
        /// row's ID, which is then used to read back the full Batch, so the previous page gets the
        /// stored record. Any failure is shown through ManageExceptions.
        /// </summary>
        public async void NewBatchPopupOk()
        {
            try
            {
                Int64 lngNewBatchID = Converters.ConvertToLong(NewBatchNo);
                if (lngNewBatchID < 0)
                {
                    throw new AlertException("Batch Number is invalid!");
                }

                //Insert new batch into database
                Int64 lngBatchID = await DBSQLBatch.InsertAsync(AppSettings.Instance.SQLConnectionString, lngNewBatchID, DateTime.Now, NewBatchDescription, "", false, 0, 0, 0.0M, false, 0.0M, null, null, null);
                // A null result means the inserted row could not be read back, which is reported
                // with the number the user typed.
                Batch bBatch = await DBSQLBatch.GetBatchByIDAsync(AppSettings.Instance.SQLConnectionString, lngBatchID);

                if (bBatch == null)
                {
                    throw new AlertException("Batch No (" + NewBatchNo + ") cannot be found!");
                }

                //Return to previous screen

                await CoreMethods.PopPageModel(bBatch, false, true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                // Runs on success and failure alike, so the popup always closes after OK.
                NewBatchPopupCancelCommand.Execute(null);
            }
        }

    #endregion

        #region SelectCommand

        /// <summary>
        /// Read by SelectCommand's CanExecute.
        /// </summary>
        private Boolean m_blnSelectCommandCanExecute = true;

        public global::Xamarin.Forms.Command SelectCommand
        {
            get;
        }

        /// <summary>
        /// The selected row is resolved by its batch number (fldBatchNo), not by its BatchID key.
        /// </summary>
        private async void Select()
        {
            try
            {
                // Nothing selected raises an AlertException, which the catch below shows through
                // ManageExceptions.
                if (SelectedItem == null)
                {
                    throw new AlertException("Batch not selected!");
                }

                Batch bBatch = await DBSQLBatch.GetBatchByNoAsync(AppSettings.Instance.SQLConnectionString, SelectedItem.fldBatchNo);
                if (bBatch == null)
                {
                    throw new AlertException(String.Format("Batch No ({0}) cannot be found!", SelectedItem.fldBatchNo));
                }

                //Return to previous screen
                await CoreMethods.PopPageModel(bBatch, false, true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        #endregion
        #region SearchCommand

        private Boolean m_blnSearchCommandCanExecute = true;

        public global::Xamarin.Forms.Command SearchCommand
        {
            get;
        }

        /// <summary>
        /// Populate is async void and handles its own errors, so this catch only sees failures
        /// raised before Populate's first await.
        /// </summary>
        private async void Search()
        {
            try
            {
                Populate();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        #endregion
        #region NewCommand

        private Boolean m_blnNewCommandCanExecute = true;

        public global::Xamarin.Forms.Command NewCommand
        {
            get;
        }

        private async void New()
        {
            try
            {
                // Only shows the popup; the batch is created in NewBatchPopupOk.
                IsNewBatchPopup = true;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        #endregion
        /// <summary>
        /// The loading screen is started before the try, and the finally always ends it, even when
        /// the query fails. The using block disposes the connection on any exit. Batches is
        /// assigned only after a successful query, so a failed search keeps the previous list.
        /// </summary>
        private async void Populate()
        {
            await ScreenLoading("Loading...");
            try
            {
                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    // Reads the template ID, the current date window and the batch filter at call
                    // time, so the search uses whatever the bound fields hold when Search runs.
                    Batches = await ProductBatch.GetProductBatches(scConnection, m_intBatchProductTemplateID, StartDate, EndDate, m_lngBatchID);
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Each command runs its matching private handler. The first three commands use the flags
        /// above as their CanExecute result.
        /// </summary>
        public ProductBatchSelectPageModel()
        {
            SelectCommand = new global::Xamarin.Forms.Command(() => Select(), () => m_blnSelectCommandCanExecute);
            SearchCommand = new global::Xamarin.Forms.Command(() => Search(), () => m_blnSearchCommandCanExecute);
            NewCommand = new global::Xamarin.Forms.Command(() => New(), () => m_blnNewCommandCanExecute);
            NewBatchPopupCancelCommand = new Command(new Action(NewBatchPopupCancel));
            NewBatchPopupOkCommand = new Command(new Action(NewBatchPopupOk));
        }
        /// <summary>
        /// Only an Int32 start value sets the template and loads the list. Any other value leaves
        /// the list empty and the template ID at 0.
        /// </summary>
        public override async void Init(Object initData)
        {
            base.Init(initData);

            try
            {
                if (initData is Int32)
                {
                    Int32 newBatchProductTemplateID = (Int32)initData;
                    m_intBatchProductTemplateID = newBatchProductTemplateID;
                    Populate();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }
    }
}
