using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using FreshMvvm;
using System;
using System.Collections.Generic;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// ReceivingLineDetailsPageModel
    /// </summary>
    public class ReceivingLineDetailsPageModel : BasePageModel
    {
        #region Private Field
        /// <summary>
        /// The IsPopup
        /// </summary>
        private bool m_IsPopup;

        /// <summary>
        /// The Order Line Details
        /// </summary>
        private OrderLineDetails m_SelectedOrderLineDetail;
        /// <summary>
        /// The selected Batch Line
        /// </summary>
        private Batch m_SelectedBatch;
        /// <summary>
        /// The BatchNo
        /// </summary>
        private string m_BatchNo;

        /// <summary>
        /// The BatchDate
        /// </summary>
        private DateTime m_BatchDate;
        /// <summary>
        /// The Batch list
        /// </summary>
        private List<Batch> m_BatchList;
        /// <summary>
        /// The ProdDate
        /// </summary>
        private DateTime m_ProdDate;
        /// <summary>
        /// The ExpDate
        /// </summary>
        private DateTime m_ExpDate;
        /// <summary>
        /// The string
        /// </summary>
        private string m_IsOrderLockedText = "LOCK";
        /// <summary>
        /// The temperature
        /// </summary>
        private string m_Temperature = "0.00";

        /// <summary>
        /// The Boolean Values
        /// </summary>
        private bool m_IsOrderLocked = true;
        #endregion Private Field

        #region Public Properties

        /// <summary>
        /// Gets or sets the is popup.
        /// </summary>
        /// <value>
        /// The is popup.
        /// </value>
        public bool IsPopup
        {
            // Plain bound flag. Nothing in this page model reads it.
            get { return m_IsPopup; }
            set
            {
                m_IsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }
        
        /// <summary>
        /// Order Lock Switch
        /// </summary>
        public bool IsOrderLocked
        {
            get { return m_IsOrderLocked; }
            set
            {
                m_IsOrderLocked = value;
                RaisePropertyChanged("IsOrderLocked");
            }
        }

        /// <summary>
        /// Changes Text of Lock Switches
        /// </summary>
        public string IsOrderLockedText
        {
            get { return m_IsOrderLockedText; }
            set
            {
                m_IsOrderLockedText = value;
                RaisePropertyChanged("IsOrderLockedText");
            }
        }

        /// <summary>
        ///Selected Pallet Line With Corresponding Details
        /// </summary>
        public OrderLineDetails SelectedOrderLineDetail
        {
            get { return m_SelectedOrderLineDetail; }
            set
            {
                m_SelectedOrderLineDetail = value;
                RaisePropertyChanged("SelectedOrderLineDetail");
            }
        }

        /// <summary>
        /// The selected batch
        /// </summary>
        public Batch SelectedBatch
        {
            get { return m_SelectedBatch; }
            set
            {
                m_SelectedBatch = value;
                RaisePropertyChanged("SelectedBatch");
            }
        }
        /// <summary>
        /// The Batch No
        /// </summary>
        public string BatchNo
        {
            get { return m_BatchNo; }
            set
            {
                m_BatchNo = value;
                RaisePropertyChanged("BatchNo");
            }
        }

        /// <summary>
        /// The Batch Date
        /// </summary>
        public DateTime BatchDate
        {
            get { return m_BatchDate; }
            set
            {
                m_BatchDate = value;
                RaisePropertyChanged("BatchDate");
            }
        }
        /// <summary>
        /// The BatchList
        /// </summary>
        public List<Batch> BatchList
        {
            get { return m_BatchList; }
            set
            {
                m_BatchList = value;
                RaisePropertyChanged("BatchList");
            }
        }
        /// <summary>
        /// The Temperature
        /// </summary>
        public string Temperature
        {
            get { return m_Temperature; }
            set
            {
                m_Temperature = value;
                RaisePropertyChanged("Temperature");
            }
        }
        /// <summary>
        /// The Production Date
        /// </summary>
        public DateTime ProdDate
        {
            get { return m_ProdDate; }
            set
            {
                m_ProdDate = value;
                RaisePropertyChanged("ProdDate");
            }
        }
        /// <summary>
        /// The Expiry Date
        /// </summary>
        public DateTime ExpDate
        {
            get { return m_ExpDate; }
            set
            {
                m_ExpDate = value;
                RaisePropertyChanged("ExpDate");
            }
        }
        /// <summary>
        /// Gets the cancel command.
        /// </summary>
        /// <value>
        /// The cancel command.
        /// </value>
        public Command CancelCommand
        {
            get
            {
                // Each read of this property creates a new Command instance.
                return new Command(async () =>
                {
                    try
                    {
                        // The page is popped with no returned data, so the caller's ReverseInit
                        // receives null.
                        await CoreMethods.PopPageModel(false, true);
                    }
                    catch (Exception ex)
                    {
                        // Failures while popping are reported to the user, not thrown.
                        await ManageExceptions(ex, "An error has occured!");
                    }
                    finally
                    {
                        // This clears any loading overlay, whether or not one was opened.
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Gets the save command.
        /// </summary>
        /// <value>
        /// The save command.
        /// </value>
        public Command SaveCommand
        {
            get
            {
                // A new Command is built on every read, just as CancelCommand is.
                return new Command(async () =>
                {
                    try
                    {
                        // The values edited on this page are copied onto the line object, which
                        // is handed back as the returned data for the previous page's ReverseInit.
                        SelectedOrderLineDetail.SelectedBatch = SelectedBatch;
                        SelectedOrderLineDetail.ProdDate = ProdDate;
                        SelectedOrderLineDetail.ExpDate = ExpDate;
                        SelectedOrderLineDetail.IsOrderLocked = IsOrderLocked;
                        await CoreMethods.PopPageModel(SelectedOrderLineDetail, false, true);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        #endregion Public Properties

        #region Override Methods

        /// <summary>
        /// Inits the specified init data.
        /// </summary>
        /// <param name="initData">The init data.</param>
        public override async void Init(object initData)
        {
            // This is async void. Errors while copying fields are caught and reported below.
            base.Init(initData);

            try
            {
                // Only an OrderLineDetails is accepted. The line is then read through the
                // OrderLineDetails type.
                if (initData is OrderLineDetails)
                {
                    SelectedOrderLineDetail = initData as OrderLineDetails;
                    // From here down, each field is read from the line's selected batch or from
                    // the line itself, so both must be set.
                    SelectedBatch = SelectedOrderLineDetail.SelectedBatch;
                    // The batch number is kept as text for editing.
                    BatchNo = SelectedBatch.BatchNo.ToString();
                    BatchDate = SelectedBatch.BatchDate;
                    Temperature = SelectedOrderLineDetail.Temperature.ToString();
                    ProdDate = SelectedOrderLineDetail.ProdDate;
                    ExpDate = SelectedOrderLineDetail.ExpDate;
                    // The switch text below is derived from this value, so this line must be set
                    // first.
                    IsOrderLocked = SelectedOrderLineDetail.IsOrderLocked;
                    // This screen shows "LOCK" or "CLEAR". The order screen's default text is
                    // "Lock".
                    IsOrderLockedText = IsOrderLocked ? "LOCK" : "CLEAR";
                    // Batches are listed for the date of the line's current batch, so other
                    // batches from that same day can be chosen.
                    BatchList = DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, BatchDate);
                }
            }
            catch (Exception ex)
            {
                // A load failure leaves the fields with whatever values were set before it.
                await ManageExceptions(ex, "An error has occured loading initial data!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion Override Methods
    }
}
