/*
 * Holds the bindable state of a purchase-order receiving page, plus a manual "blank receive"
 * routine that books the outstanding amount of one order line as stock without scanning. Most
 * members are properties whose setters store a backing field and raise a change notification so
 * the bound view refreshes. A few setters also push the value elsewhere: the batch and temperature
 * go into SelectedOrderDetail, IsFrozen sets OrderStatus, NormalMode sets ModeButtonText and
 * SelectedPalletLocation sets Location. RecieveBlank reads this page state, builds rows in shared
 * DataTable fields and bulk-inserts them over one SQL connection. It then writes the new received
 * totals to the server, the local cache and OrderDetailList, and throws AlertException or
 * PurchaseOrderException for the caller to show.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Data;
using FreshMvvm;
using System.Linq;
using System.Threading.Tasks;
using Acr.UserDialogs;

using Xamarin.Forms;

using SQLite;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfAutoComplete.XForms;
using Newtonsoft.Json;
using Valtatia.Common;

namespace Valtatia.PCS.Mobile.ViewModels
{
	public partial class PurchaseOrderDetailPageModel :  BasePageModel, IBarcodeListener
	{
		private bool m_blnIsBlankRecieval;

		private bool m_blnSelectingIndividualBatch;

		public bool IsBlankRecieval
		{
			get { return m_blnIsBlankRecieval; }
			set
			{
				m_blnIsBlankRecieval = value;
				RaisePropertyChanged("IsBlankRecieval");
			}
		}

		public bool SelectingIndividualBatch
		{
			get { return m_blnSelectingIndividualBatch; }
			set
			{
				m_blnSelectingIndividualBatch = value;
				RaisePropertyChanged("SelectingIndividualBatch");
			}
		}

		/// <summary>
		/// Read-only pass-through to the app-wide setting. There is no setter and no notification,
		/// so a bound view sees a change to the setting only if something raises
		/// "EnableIndividualTemp".
		/// </summary>
		public bool EnableIndividualTemp
        {
            get
            {
                return AppSettings.Instance.EnableIndividualTemp;
            }
        }

		public bool EnableIndividualBatch
        {
            get
            {
                return AppSettings.Instance.EnableIndividualBatch;
            }
        }


        /// <summary>
        /// Besides updating the page field, the setter copies the text onto
        /// SelectedOrderDetail.BatchNo when a line is selected. With no line selected, only the
        /// page field changes.
        /// </summary>
        public string OrderDetailBatchNo
        {
            get { return m_strOrderDetailBatchNo; }
            set
            {
                m_strOrderDetailBatchNo = value;
				if(SelectedOrderDetail != null)
					SelectedOrderDetail.BatchNo = m_strOrderDetailBatchNo;
                RaisePropertyChanged("OrderDetailBatchNo");
            }
        }

	   /// TEMPERATURE
        public string OrderDetailTemperature
        {
            get { return m_strOrderDetailTemperature; }
            // The typed text is always kept for display. It is only written to the selected line
            // when the converted value is above -1: "4.5" stores 4.5, while "-3" gives -3, which
            // fails the check, so the line keeps its previous temperature.
            set
            {
                m_strOrderDetailTemperature = value;
                if(SelectedOrderDetail != null)
                {
					var newTemp = Converters.ConvertToDecimal(m_strOrderDetailTemperature);
					if(newTemp > -1)
						SelectedOrderDetail.OrderDetailTempurature = newTemp;
                }
                RaisePropertyChanged("OrderDetailTemperature");
            }
        }

		private bool m_blnIsFrozen;
        /// <summary>
        /// Setting this overwrites OrderStatus with "FROZEN" or an empty string, replacing any
        /// status set before. RecieveBlank also passes this flag to GetOffset when it works out the
        /// expiry offset.
        /// </summary>
        public bool IsFrozen
        {
            get { return m_blnIsFrozen; }
            set
            {
                m_blnIsFrozen = value;
                if (m_blnIsFrozen)
                    OrderStatus = "FROZEN";
                else OrderStatus = string.Empty;

                RaisePropertyChanged("IsFrozen");
            }
        }

        /// <summary>
        /// Drives the button caption: true shows "NORMAL" and false shows "CARCASS". ModeButtonText
        /// raises its own notification before this one is raised.
        /// </summary>
        public bool NormalMode
        {
            get { return m_blnNormalMode; }
            set
            {
                m_blnNormalMode = value;
                if (m_blnNormalMode)
                    ModeButtonText = "NORMAL";
                else
                    ModeButtonText = "CARCASS";

                RaisePropertyChanged("NormalMode");
            }
        }

        public string ModeButtonText
        {
            get { return m_strModeButtonText; }
            set
            {
                m_strModeButtonText = value;
                RaisePropertyChanged("ModeButtonText");
            }
        }

		

        private bool m_blnIsFullScreen;
        public bool IsFullScreen
        {
            get { return m_blnIsFullScreen; }
            set
            {
                m_blnIsFullScreen = value;
                RaisePropertyChanged("IsFullScreen");
            }
        }

		private SMSOrder m_soSelectedTransferOrder;
        /// <summary>
        /// Stores the chosen transfer order and notifies the view. RecieveBlank does not read it.
        /// </summary>
        public SMSOrder SelectedTransferOrder
        {

            get { return m_soSelectedTransferOrder; }
            set
            {
                m_soSelectedTransferOrder = value;
				RaisePropertyChanged("SelectedTransferOrder");
            }
        }

		private Transfer m_tSelectedTransfer;
        public Transfer SelectedTransfer
        {

            get { return m_tSelectedTransfer; }
            set
            {
                m_tSelectedTransfer = value;
				RaisePropertyChanged("SelectedTransfer");
            }
        }

		/// <summary>
		/// Receives whatever is still outstanding on OrderDetailList[intIndex] as new stock. It
		/// returns without writing anything when the line has no ordered quantity, the product is
		/// traceable, the line is already fully received, or CheckOrderDetailAsync rejects the
		/// amount. It throws when a required location, batch, product or temperature is missing.
		/// All server writes go through the one connection opened here, which the using block
		/// disposes on every return or throw.
		/// </summary>
		async Task RecieveBlank(int intIndex)
        {
			// Lines with zero or negative ordered quantity are skipped before any connection is
			// opened.
			if (OrderDetailList[intIndex].OrderDetailQty<=0)
            {
                return;
            }

            using(SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {

                await scConnection.OpenAsync();

                // When locations are tracked through TransactionAdditional rows, a pallet location
                // must be chosen before anything is written.
                if(IsTransactionAdditional)
                {
                    if(SelectedPalletLocation == null)
                    {
						throw new AlertException("Location has not been selected!");
                    }
                }
					

                CheckExpProdDate();
         
                // An empty or null batch number stops the receive. The message is phrased as a
                // question for the caller to put to the operator.
                if (BatchNo == null || BatchNo == "")
                {
					throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                }

                // The product comes from the local database. Its piece count, fixed weight and
                // traceable flag drive the quantity maths below.
                var objProduct = App.Database.GetProduct(OrderDetailList[intIndex].ProductCode, true);
                if (objProduct == null)
                    throw new AlertException("Product " + OrderDetailList[intIndex].ProductCode + " could not found!");

                int intPieces = objProduct.ProductPieces;

				// Traceable products are never blank-received. The method returns here, before any
				// row is built.
				if(objProduct.ProductTraceble)
				{
					return;
				}

				// Set productqty and weight based on item type
              

				decimal decProductQty;
				decimal productWeight;
                // Works out the remaining carton count and weight. For a KG line ordered 100 with
                // 40 received and fixed weight 20, the weight is 60 and the count is 3. For a
                // count line ordered 10 with 4 received and fixed weight 2.5, the count is 6 and
                // the weight is 15.
                if (ReturnItemType(OrderDetailList[intIndex].OrderDetailItemType) == "KG")
                {
					// A KG line whose received weight already meets the ordered weight is
					// complete, so nothing is added.
					if(OrderDetailList[intIndex].OrderDetailQtyWeightReceived >=OrderDetailList[intIndex].OrderDetailQty)
					{
						return;
					}

                    productWeight = OrderDetailList[intIndex].OrderDetailQty;
					if(OrderDetailList[intIndex].OrderDetailQtyWeightReceived>0)
						productWeight = productWeight - OrderDetailList[intIndex].OrderDetailQtyWeightReceived;

					// Without a positive fixed weight, the remaining weight is booked as a single
					// carton.
					if(objProduct.ProductFixWeight!=null)
					{
						if(objProduct.ProductFixWeight.Value >0)
							decProductQty = productWeight / objProduct.ProductFixWeight.Value;
						else
							decProductQty = 1;
					}
					else
						 decProductQty = 1;
                }
                else
                {
					// A count line whose received quantity already meets the order is complete.
					if(OrderDetailList[intIndex].OrderDetailQtyReceived>=OrderDetailList[intIndex].OrderDetailQty)
					{
						return;
					}

                    decProductQty = OrderDetailList[intIndex].OrderDetailQty;

					

					if(OrderDetailList[intIndex].OrderDetailQtyReceived>0)
						decProductQty = decProductQty - OrderDetailList[intIndex].OrderDetailQtyReceived;

					// Without a positive fixed weight there is no way to derive weight from a
					// count, so the weight is booked as 0.
					if(objProduct.ProductFixWeight!=null)
					{
						if(objProduct.ProductFixWeight.Value >0)
							productWeight =  objProduct.ProductFixWeight.Value * decProductQty;
						else
							productWeight = 0;
					}
					else
						productWeight = 0;
                }	

                var dteTransactionDate = DateTime.Now;
                // The transaction stamp takes the calendar day from ProdDate and the current time
                // of day. A production date of the 3rd received at 14:05:10 gives the 3rd at
                // 14:05:10.
                dteTransactionDate = new DateTime(ProdDate.Year, ProdDate.Month, ProdDate.Day, dteTransactionDate.Hour, dteTransactionDate.Minute, dteTransactionDate.Second);

                //SetExpiry date ahead
                var dteExpiryDate = ExpDate;

                // Items count as fresh when the order temperature is above -5: 2 gives fresh, -18
                // gives not fresh. GetFresh may still override this further down.
                var decTemperature = Converters.ConvertToDecimal(Temperature);
				if(string.IsNullOrWhiteSpace(Temperature))
					throw new AlertException("Order Temperature Invalid!");
                bool blnTransactionFresh = decTemperature > -5;

                int intTransactionExpiryOffset = 0;

				// Keeps weights written to the stock, receive and kill rows at zero or above.
				if(productWeight< 0)
					productWeight = 0;

                //CHECK IF THE FIRST EVER SCAN IS BEING DONE ON THIS ORDER, IF SO THEN SET IT AS RECEIVED
                if (OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
                {
                    // Only when no line of the order has any received quantity yet is the order
                    // stamped as received. This check runs before this receive updates the list,
                    // so the first receive on an order triggers it.
                    DBSQLOrder.UpdateRecievedDate(scConnection, SelectedPurchaseOrder.OrderID, DateTime.Now);
                }

                int intTraceable = objProduct.ProductTraceble ? 1 : 0;
                int intPiecesDependant = objProduct.ProductPiecesDependent ? 1 : 0;
                var decPrice = GetPrice(OrderDetailList[intIndex].ProductCode, null);
                if (intPieces < 1)
                    intPieces = objProduct.ProductPieces;

                // A positive offset from GetOffset replaces the page's ExpDate with the
                // transaction date plus that many days. Otherwise ExpDate is used as entered.
                intTransactionExpiryOffset = await GetOffset(OrderDetailList[intIndex], IsFrozen, scConnection);

                if (intTransactionExpiryOffset > 0)
                {
                    dteExpiryDate = dteTransactionDate.AddDays(intTransactionExpiryOffset);
                }

                // The stored offset is recomputed as the absolute difference in days, truncated by
                // the cast. An expiry 6.75 days after the transaction stores 6, and one 3 days
                // before it stores 3.
                TimeSpan ts = dteExpiryDate - dteTransactionDate;
                intTransactionExpiryOffset = (int)Math.Abs(ts.TotalDays);

                // With divide-on-manual set, the total weight is spread across the cartons: 60 kg
                // over 3 cartons gives 20 per row. Otherwise every row carries the full remaining
                // weight.
                decimal decDividedWeight = productWeight;
                if (m_blnIsDivideWeightOnManual)
                    decDividedWeight = productWeight / decProductQty;
                

                // The cast drops any fraction. A KG line with 50 kg left and fixed weight 20 has a
                // count of 2.5, which gives 2 rows.
                int intTransactionCount = (int)decProductQty;

				//manual recieve non carton to pieces
				if(AppSettings.Instance.NonTraceableCartonToPieces)
				{
					// Only for non trace - call it Product per-carton
					if(intTraceable == 0)
					{
						// With carton-to-pieces enabled, each carton of a pieces-dependent product
						// becomes one row per piece. For example, 3 cartons of 4 pieces give 12
						// single-piece rows, and with divide-on-manual the 20 kg per carton
						// becomes 5 kg per row. intTraceable is always 0 here because traceable
						// products returned earlier.
						if(intPiecesDependant == 1)
						{
							intTransactionCount = intTransactionCount * intPieces;
							if (m_blnIsDivideWeightOnManual && intPieces > 0)
								decDividedWeight = decDividedWeight / intPieces;
							intPieces = 1;
						}
					}
				}
				


                // Nothing is written unless CheckOrderDetailAsync accepts the amount. The line is
                // cloned so the list entry stays unchanged until the writes succeed.
                if (await CheckOrderDetailAsync(OrderDetailList[intIndex], decProductQty, productWeight))
                {
                    var tempOrderDetail = OrderDetailList[intIndex].Clone();
                    // CheckNewBatch runs before lngBatchInID and lngBatchOutID are read below.
                    await CheckNewBatch(tempOrderDetail.ProductCode);
                    // Transaction, stock and kill rows take product fields from the first row of
                    // this server lookup, which must return at least one row.
                    DataTable dtProduct = DBSQLProduct.GetProduct(scConnection, tempOrderDetail.ProductCode);
                    if (dtProduct.Rows.Count < 1)
                        throw new AlertException("Product could not be found!");

                    string strProductGrade = "";
                    // A null grade becomes an empty string for the kill rows. The transaction rows
                    // copy the raw column value, including DBNull.
                    if (dtProduct.Rows[0]["fldProductGrade"] != DBNull.Value)
                        strProductGrade = dtProduct.Rows[0]["fldProductGrade"].ToString();

                    long lngLocationID = GetLocationID(dtProduct.Rows[0]["fldProductCategoryDescription"].ToString(), tempOrderDetail.ProductCode);

                    var intSpeciesCode = Converters.ConvertToInteger(dtProduct.Rows[0]["fldSpecieCode"].ToString());
                    // This update uses its own call with the connection string rather than
                    // scConnection.
                    DBSQLBatch.UpdateSpeciesCode(MyDeclaration.SQLConnectionString, lngBatchInID, intSpeciesCode);

                    // These DataTables are fields shared across calls, so they are emptied first
                    // to keep rows from an earlier receive from being inserted again. Two receives
                    // must not run at the same time on one instance.
                    m_dtTransactions.Clear();
                    m_dtXStock.Clear();
                    m_dtReceiveOrder.Clear();
                    m_dtMobilePrinting.Clear();
                    m_dtTransactionAdditional.Clear();
                    m_dtPalletDetails.Clear();
                    m_dtKills.Clear();

                    // When kill numbering is active, the next kill number is fetched once and
                    // incremented per row in the loop. The same condition sets the last argument
                    // of the KILL bulk insert.
                    long lngKILLNEXTNO = -1;
					if(m_lngKillStartvalue > -1)
						lngKILLNEXTNO = DBSQLKill.GetIncrementedStartKillNo(scConnection);

                    blnTransactionFresh = GetFresh(OrderDetailList[intIndex], blnTransactionFresh);
				

                    // One identical transaction row is built per carton or piece. They differ only
                    // in the ID the database assigns on insert.
                    for(int i = 0; i<intTransactionCount ;i++)
                    {
                        DataRow drNewTransaction = m_dtTransactions.NewRow();
                        drNewTransaction["fldProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                        drNewTransaction["fldGradeCode"] = dtProduct.Rows[0]["fldProductGrade"];
                        drNewTransaction["fldTransactionFresh"] = blnTransactionFresh;
                        drNewTransaction["fldPackageCode"] = GetPackage(OrderDetailList[intIndex], dtProduct.Rows[0]["fldProductPackage"].ToString());
                        drNewTransaction["fldTransactionDateTime"] = dteTransactionDate;
                        drNewTransaction["fldTransactionExpiryOffset"] = intTransactionExpiryOffset;
                        drNewTransaction["fldTransactionExpiryDate"] = dteExpiryDate;
                        drNewTransaction["fldTransactionPieces"] = intPieces;
                        drNewTransaction["fldTransactionExport"] = dtProduct.Rows[0]["fldProductExport"];
                        drNewTransaction["fldTransactionCarton"] = true;
                        drNewTransaction["fldProductEAN"] = dtProduct.Rows[0]["fldProductEANBarcode"];
                        drNewTransaction["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                        drNewTransaction["fldTransactionNetWeight"] = decDividedWeight;
                        drNewTransaction["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                        drNewTransaction["fldBatchID"] = lngBatchOutID;
						drNewTransaction["fldTransactionSold"] = false;
						/// These variables are set when scanning a KILL carton
						/// BUT not set when onmanual note

						drNewTransaction["fldExternalSerial"] = "";
                        drNewTransaction["fldTransactionCustomer"] = "";
                        drNewTransaction["fldTransactionTareWeight"] = 0;
                        drNewTransaction["fldTrasnactionNote"] = "";
                        drNewTransaction["fldTransactionStateID"] = m_lngStateID;
                        // The supplier field is built as the supplier name followed by the order
                        // number in brackets, for example "Name(1234)".
                        drNewTransaction["fldTransactionPrice"] = decPrice;
                        //Store the Supplier Name (SaleID in the CS) ~ X
                        drNewTransaction["fldTransactionSupplier"] = SelectedPurchaseOrder.SupplierName +  "(" + SelectedPurchaseOrder.OrderNumber + ")";

                        m_dtTransactions.Rows.Add(drNewTransaction);
                    }

                   //BulkUpload scanned records
                    DataTable dtRecieveOrderDetails = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, new[] { "fldTransactionID" }, m_dtTransactions, false);

                    // The bulk insert returns the generated fldTransactionID values. Each returned
                    // ID produces exactly one row in each follow-up table, so those tables stay
                    // aligned with the inserted transactions.
                    var lngTransactionId = 0L;

                    foreach (DataRow drCheck in dtRecieveOrderDetails.Rows)
                    {
                        lngTransactionId = Converters.ConvertToLong(drCheck["fldTransactionID"].ToString());

                        //ROW COUNT FIX
                        if(IsTransactionAdditional)
                        {
                            // The new location row uses the same ID as current and previous
                            // location and starts in status "Created".
                            DataRow drTransactionAdd = m_dtTransactionAdditional.NewRow();
                            drTransactionAdd["fldTransactionID"] = lngTransactionId;
                            drTransactionAdd["fldPalletLocationID"] = lngLocationID; 
                            drTransactionAdd["CreatedDateTime"] = DateTime.Now; 
                            drTransactionAdd["ModifiedDateTime"] = DateTime.Now; 
                            drTransactionAdd["fldPreviousLocationID"] = lngLocationID; 
                            drTransactionAdd["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode; 
                            drTransactionAdd["TransactionAdditionalStatus"] = "Created"; 

                            m_dtTransactionAdditional.Rows.Add(drTransactionAdd);
                        }

                        // Each stock row represents one unit with the per-row weight. Its scanned
                        // code holds the transaction ID as text, which links it back to the
                        // transaction.
                        DataRow drNewXStock = m_dtXStock.NewRow();
                        drNewXStock["StockID"] = Guid.NewGuid();
                        drNewXStock["StockDate"] = DateTime.Now;
                        drNewXStock["StockReceivedDate"] = SelectedPurchaseOrder.OrderReceivedDate;
                        drNewXStock["StockPurchaseOrderNumber"] = SelectedPurchaseOrder.OrderNumber;
                        drNewXStock["StockBatch"] = BatchNo;
                        drNewXStock["ProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                        drNewXStock["StockQty"] = 1;
                        drNewXStock["StockWeight"] = decDividedWeight;
                        drNewXStock["StockQtyUsed"] = 0.0;
                        drNewXStock["StockWeightUsed"] = 0.0;
                        drNewXStock["StockScannedCode"] = lngTransactionId.ToString();
                        m_dtXStock.Rows.Add(drNewXStock);

                        // The receive row records the batch as lngBatchInID in text form, while
                        // the stock row above stores the typed BatchNo. Its note and serial carry
                        // the transaction ID.
                        DataRow drReceiveOrder = m_dtReceiveOrder.NewRow();
                        drReceiveOrder["ReceiveOrderID"] = Guid.NewGuid();
                        drReceiveOrder["OrderID"] = SelectedPurchaseOrder.OrderID;
                        drReceiveOrder["ReceiveOrderDate"] = SelectedPurchaseOrder.OrderReceivedDate;
                        drReceiveOrder["ProductCode"] = dtProduct.Rows[0]["fldProductCode"];
                        drReceiveOrder["ReceiveOrderQty"] = 1;
                        drReceiveOrder["ReceiveOrderWeight"] = decDividedWeight;
                        drReceiveOrder["ReceiveOrderBatchNumber"] = lngBatchInID.ToString();
                        drReceiveOrder["ReceiveOrderUsedBy"] = dteExpiryDate;
                        drReceiveOrder["ReceiveOrderType"] = tempOrderDetail.OrderDetailItemType;
                        drReceiveOrder["ReceiveOrderNote"] = lngTransactionId.ToString() + ":Saved";
                        drReceiveOrder["ReceiveOrderSerial"] = lngTransactionId.ToString();

                        m_dtReceiveOrder.Rows.Add(drReceiveOrder);

                        /* KILL */
                        DataRow drKILL = m_dtKills.NewRow();
                        // The kill row is filled with neutral defaults. Only the date, weight,
                        // operator, grade, RFID (the transaction ID) and note carry data from this
                        // receive.
                        drKILL["fldKillNLISNo"] = ""; 
                        drKILL["fldKillDate"] = DateTime.Now; 
                        drKILL["fldKillWeight"] = decDividedWeight; 
                        drKILL["fldKillFatScore"] = 0; 
                        drKILL["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                        drKILL["fldKillNLISExported"] = false;
                        drKILL["fldRFID"] = lngTransactionId.ToString();
                        drKILL["fldGradeCode"] = strProductGrade;
                        drKILL["fldBruiseRight"] = "";
                        drKILL["fldBruiseLeft"] = "";
                        drKILL["fldBodyNo"] = 0;
                        drKILL["fldMSAOSS"] = 0;
                        drKILL["fldMSAFatDist"] = false;
                        drKILL["fldMSAHumpHeight"] = 0;
                        drKILL["fldMSADNABarcode"] = "";
                        drKILL["fldMSAMeatColour"] = "";
                        drKILL["fldMSAPHU"] = 0;
                        drKILL["fldMSAAUSMB"] = 0;
                        drKILL["fldMSAMB"] = 0;
                        drKILL["fldKillTrim"] = 0;
                        drKILL["fldKillDentition"] = 0;
                        drKILL["fldKillNote"] = "Transaction";
                        drKILL["fldPriceAdjust"] = 0;
                        drKILL["fldMuscleScore"] = "";
                        drKILL["fldLotID"] = 0;
                        drKILL["fldKillRightSideWeight"] = 0;
                        drKILL["fldKillLeftSideWeight"] = 0;
                        drKILL["fldMSABoningGroup"] = ""; 
                        drKILL["fldEarTag"] = ""; 
                        drKILL["fldKillNLISUploadNo"] = ""; 
                        drKILL["fldKillLeftCondemedReason"] = ""; 
                        drKILL["fldKillLeftCondemed"] = ""; 
                        drKILL["fldKillRightCondemedReason"] = ""; 
                        drKILL["fldKillRightCondemed"] = ""; 
                        drKILL["fldKillTailtag"] = ""; 
                        drKILL["fldKillTareWeight"] = 0; 
                        drKILL["fldKillDataModified"] = false; 
                        drKILL["fldMSAGradeCode"] = 0; 
                        drKILL["fldMSARib"] = 0; 
                        drKILL["fldMSARibFat"] = 0; 
                        drKILL["fldMSAEMA"] = 0; 
                        drKILL["fldMSAFatColour"] = 0; 
                        drKILL["fldMSALoinTemp"] = 0; 
                        drKILL["fldMSAGrader"] = ""; 
                        drKILL["fldKillSex"] = "";
                        drKILL["fldMSAChainNo"] = 0; 
                        drKILL["fldMSAHidePullerDamage"] = 0; 
                        drKILL["fldMSAFailMisc"] = 0; 
                        drKILL["fldMSAButtShape"] = ""; 
                        drKILL["fldMSAWeightClass"] = 0; 
                        drKILL["fldMSAIndex"] = 0; 
                        drKILL["fldMSAFatClass"] = ""; 
                        drKILL["fldKillDamageNote"] = ""; 
                        drKILL["fldKillDestinationID"] = 0; 
                        drKILL["fldKillLiveWgt"] = 0;
                        drKILL["KillRFIDRight"] = "";
                        drKILL["KillRFIDLeft"] = "";

						
						// Consecutive kill numbers are handed out in transaction order, starting
						// from the value fetched before the loop.
						if(m_lngKillStartvalue > -1)
						{
							drKILL["fldKillNumber"] = lngKILLNEXTNO;
							lngKILLNEXTNO++;
						}


                        m_dtKills.Rows.Add(drKILL);

                        // Pallet detail rows are built only after a pallet has been created, and
                        // they attach each transaction to CurrentPallet.
                        if(PalletCreated)
                        {
                            DataRow drPalletDetails = m_dtPalletDetails.NewRow();
                            drPalletDetails["fldPalletID"] = CurrentPallet.PalletID;
                            drPalletDetails["fldTransactionID"] = lngTransactionId; 
                            drPalletDetails["fldPalletCartonSold"] = false; 
                            drPalletDetails["PalletDetailDatetime"] = DateTime.Now; 
                            drPalletDetails["PalletDetailNote"] = PalletNo; 
                            m_dtPalletDetails.Rows.Add(drPalletDetails);
                        }

						if(PrintOnManual)
                        {
                            // A print job is queued per transaction only when mobile printing and
                            // a mobile printer are both available. Each job asks for PrintQty
                            // copies.
                            if(AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                            {
                                DataRow drNewMobilePrint = m_dtMobilePrinting.NewRow();
                                drNewMobilePrint["MobileLabelPrinterID"] = AppSettings.Instance.MobileLabelPrinterID;
                                drNewMobilePrint["MobileLabelTypeID"] = m_lngMobileLabelID;
                                drNewMobilePrint["PrimaryKey"] = lngTransactionId; //TransactionID
                                drNewMobilePrint["CreatedDate"] = DateTime.Now;
                                drNewMobilePrint["PrintedDate"] = DBNull.Value;
                                drNewMobilePrint["PrintError"] = DBNull.Value;
                                drNewMobilePrint["Copies"] = PrintQty;

                                m_dtMobilePrinting.Rows.Add(drNewMobilePrint);
                            }
                        }
					}


                    // Kill rows are inserted first, then the optional TransactionAdditional rows,
                    // then stock and receive rows.
                    var dtReturnKills = SqlBulkOperations.BulkInsert(scConnection, "KILL", new string[] { "fldKillNumber" }, new[] { "fldKillNumber" }, m_dtKills, m_lngKillStartvalue > -1 ? true : false);

                    if(IsTransactionAdditional)
                    {
                        SqlBulkOperations.BulkInsert(scConnection, "TransactionAdditional", new string[] { "TransactionAdditionalID" }, new[] { "TransactionAdditionalID" }, m_dtTransactionAdditional);
                    }                   

                    SqlBulkOperations.BulkInsert(scConnection, "xStock", new string[] { "StockID" }, new[] { "StockID" }, m_dtXStock);
                    SqlBulkOperations.BulkInsert(scConnection, "ReceiveOrder", new string[] { "ReceiveOrderID" }, new[] { "ReceiveOrderID" }, m_dtReceiveOrder);
                    // Guarded by PrintOnManual alone, so when the printer settings blocked every
                    // job this inserts an empty table.
                    if(PrintOnManual)
                        SqlBulkOperations.BulkInsert(scConnection, "MobileLabelPrintJobs", new string[] { "MobileLabelPrintJobID" }, new[] { "MobileLabelPrintJobID" }, m_dtMobilePrinting);

                    // The received totals accumulate on the clone. A line with 4 received plus 6
                    // now shows 10.
                    tempOrderDetail.OrderDetailQtyReceived = tempOrderDetail.OrderDetailQtyReceived + decProductQty;
                    tempOrderDetail.OrderDetailQtyWeightReceived = tempOrderDetail.OrderDetailQtyWeightReceived + productWeight;
                    // The local cache is updated only when scan caching is on and an entry
                    // matching both the order ID and the detail ID exists.
                    if (m_blnCacheScans)
                    {
                        var codOrderDetail = m_lstCacheOrderDetails.FirstOrDefault(o => o.OrderID == tempOrderDetail.OrderID && o.OrderDetailID == tempOrderDetail.OrderDetailID);
                        if (codOrderDetail != null)
                        {
                            codOrderDetail.OrderDetailQty = tempOrderDetail.OrderDetailQty;
                            codOrderDetail.OrderDetailQtyReceived = tempOrderDetail.OrderDetailQtyReceived;
                            codOrderDetail.OrderDetailQtyWeightReceived = tempOrderDetail.OrderDetailQtyWeightReceived;
                            await App.Database.CacheOrderDetail(codOrderDetail);
                        }
                    }

                    /* UPDATE ORDER QTY AND WEIGHT RECEIVED */
                    DBSQLOrderDetail.UpdateOrderDetail(scConnection, tempOrderDetail);

                    // Refreshes the displayed totals as text.
                    ReceivedQty = tempOrderDetail.OrderDetailQtyReceived.ToString();
                    ReceivedWeight = tempOrderDetail.OrderDetailQtyWeightReceived.ToString();

                    // Replacing the list entry with the updated clone is what makes later calls
                    // see this line as received.
                    OrderDetailList[intIndex] = tempOrderDetail;

                   

                    // On an unlocked order, the expiry is reset to yesterday and the batch is
                    // cleared, so the next receive needs fresh entries. A locked order keeps them
                    // for the next line.
                    if(!IsOrderLocked)
                    {
						ExpDate = DateTime.Now.AddDays(-1);
                        BatchNo = null;
                        SelectedBatch = null;
                    }           

                    SetAsChanged(OrderDetailList[intIndex]);
                }
            }
        }


        /// <summary>
        /// Unlike most setters here, this one raises a notification only when the value actually
        /// changes, using an ordinal comparison.
        /// </summary>
        public string OrderInternalNote
        {
            get { return m_strOrderInternalNote; }
            set
            {
                if (!string.Equals(m_strOrderInternalNote, value))
                {
                    m_strOrderInternalNote = value;
                    RaisePropertyChanged("OrderInternalNote");
                }

            }
        }

        #region M

        /// <summary>
        /// Also written by the IsFrozen setter, which replaces it with "FROZEN" or an empty string.
        /// </summary>
        public string OrderStatus
        {
            get { return m_strOrderStatus; }
            set
            {
                m_strOrderStatus = value;
                RaisePropertyChanged("OrderStatus");
            }
        }

        #endregion

        #region Popup Settings

        private bool m_blnIsPopupTraceableNoSerial;
        public bool IsPopupTraceableNoSerial
        {
            get { return m_blnIsPopupTraceableNoSerial; }
            set
            {
                m_blnIsPopupTraceableNoSerial = value;
                RaisePropertyChanged("IsPopupTraceableNoSerial");
            }
        }

        #endregion

        private int m_intCartonCountTotal;
        public int CartonCountTotal
        {
            get { return m_intCartonCountTotal; }
            set
            {
                m_intCartonCountTotal = value;
                RaisePropertyChanged("CartonCountTotal");
            }
        }

        private int m_intTotal;
        public int Total
        {
            get { return m_intTotal; }
            set
            {
                m_intTotal = value;
                RaisePropertyChanged("Total");
            }
        }

        public string ExternalSerialNo
        {
            get { return m_strExternalSerialNo; }
            set
            {
                m_strExternalSerialNo = value;
                RaisePropertyChanged("ExternalSerialNo");
            }
        }

        private bool m_blnIsPopupTraceable;
        public bool IsPopupTraceable
        {
            get { return m_blnIsPopupTraceable; }
            set
            {
                m_blnIsPopupTraceable = value;
                RaisePropertyChanged("IsPopupTraceable");
            }
        }

		/// <summary>
		/// Computed from the current product and reports true when no product is loaded. No
		/// notification is raised for it, so a bound view refreshes it only when something raises
		/// "ProductTraceable".
		/// </summary>
		public bool ProductTraceable
		{
			get
			{
				return m_pProduct == null ? true : m_pProduct.ProductTraceble;
			}
		}

        public string EANQty
        {
            get { return m_strEANQty; }
            set
            {
                m_strEANQty = value;
                RaisePropertyChanged("EANQty");
            }
        }

        public bool IsCreatePallet
        {
            get { return m_blnIsCreatePallet; }
            set
            {
                m_blnIsCreatePallet = value;

                RaisePropertyChanged("IsCreatePallet");
            }
        }

        private bool m_blnIsPromptLocation;
        public bool IsPromptLocation
        {
            get { return m_blnIsPromptLocation; }
            set
            {
                m_blnIsPromptLocation = value;

                RaisePropertyChanged("IsPromptLocation");
            }
        }

        private bool m_blnTransactionAdditional;
        /// <summary>
        /// RecieveBlank reads this flag to require a pallet location and to add a
        /// TransactionAdditional row per transaction.
        /// </summary>
        public bool IsTransactionAdditional
        {
            get { return m_blnTransactionAdditional; }
            set
            {
                m_blnTransactionAdditional = value;

                RaisePropertyChanged("IsTransactionAdditional");
            }
        }

        public List<PalletLocation> PalletLocationList
        {
            get { return m_lstPalletLocationList; }
            set
            {
                m_lstPalletLocationList = value;
                RaisePropertyChanged("PalletLocationList");
            }
        }

        public string Location
        {
            get { return m_strLocation; }
            set
            {
                m_strLocation = value;
                RaisePropertyChanged("Location");
            }
        }

        private PalletLocation m_objSelectedPalletLocation;
        /// <summary>
        /// A non-null selection copies its description into Location. Setting null leaves the last
        /// description showing.
        /// </summary>
        public PalletLocation SelectedPalletLocation
        {
            get { return m_objSelectedPalletLocation; }
            set
            {
                m_objSelectedPalletLocation = value;
                if (m_objSelectedPalletLocation != null)
                    Location = m_objSelectedPalletLocation.PalletLocationDescription;
                RaisePropertyChanged("SelectedPalletLocation");
            }
        }

        private bool m_blnIsPrintOnManual;
        /// <summary>
        /// When true, RecieveBlank queues mobile label print jobs for each new transaction, subject
        /// to the printer settings.
        /// </summary>
        public bool PrintOnManual
        {
            get { return m_blnIsPrintOnManual; }
            set
            {
                m_blnIsPrintOnManual = value;
                RaisePropertyChanged("PrintOnManual");
            }
        }

        private bool m_blnIsPrintOnScan;
        public bool IsPrintOnScan
        {
            get { return m_blnIsPrintOnScan; }
            set
            {
                m_blnIsPrintOnScan = value;
                RaisePropertyChanged("IsPrintOnScan");
            }
        }

        /// <summary>
        /// Copied into each queued print job as the number of copies.
        /// </summary>
        public int PrintQty
        {
            get { return m_intPrintQty; }
            set
            {
                m_intPrintQty = value;

                RaisePropertyChanged("PrintQty");
            }
        }

        private global::Xamarin.Forms.Entry m_SelectedEntry;
        /// <summary>
        /// Holds a reference to a view control, so the page model keeps that control alive while
        /// the reference is stored.
        /// </summary>
        public global::Xamarin.Forms.Entry SelectedEntry
        {
            get { return m_SelectedEntry; }
            set
            {
                m_SelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }

        public int ItemIndex
        {
            get { return m_ItemIndex; }
            set
            {
                m_ItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        private ProductBarcodeEntity m_CurrentBarcode;
        public ProductBarcodeEntity CurrentBarcode
        {
            get { return m_CurrentBarcode; }
            set
            {
                m_CurrentBarcode = value;
                RaisePropertyChanged("CurrentBarcode");
            }
        }

        public bool PalletUseByCartonExp
        {
            get
            {
                return m_blPalletUseByCartonExp;
            }
            set
            {
                m_blPalletUseByCartonExp = value;

                RaisePropertyChanged("PalletUseByCartonExp");
            }
        }

        public bool GoodsReceivedPrintPalletOnComplete
        {
            get
            {
                return m_blGoodsReceivedPrintPalletOnComplete;
            }
            set
            {
                m_blGoodsReceivedPrintPalletOnComplete = value;

                RaisePropertyChanged("GoodsReceivedPrintPalletOnComplete");
            }
        }

        #region Popups

        private bool m_IsPopup;
        public bool IsPopup
        {
            get { return m_IsPopup; }
            set
            {
                m_IsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        private bool m_blnIsPopupProductQtyWeight;
        public bool IsPopupProductQtyWeight
        {
            get { return m_blnIsPopupProductQtyWeight; }
            set
            {
                m_blnIsPopupProductQtyWeight = value;
                RaisePropertyChanged("IsPopupProductQtyWeight");
            }
        }

        private bool m_blnIsPopupSelectLocation;
        public bool IsPopupSelectLocation
        {
            get { return m_blnIsPopupSelectLocation; }
            set
            {
                m_blnIsPopupSelectLocation = value;
                RaisePropertyChanged("IsPopupSelectLocation");
            }
        }

        private bool m_IsPopupBatch;
        public bool IsPopupBatch
        {
            get { return m_IsPopupBatch;; }
            set
            {
                m_IsPopupBatch = value;
                RaisePropertyChanged("IsPopupBatch");
            }
        }

        private bool m_IsPopupAdd;
        public bool IsPopupAdd
        {
            get { return m_IsPopupAdd; }
            set
            {
                m_IsPopupAdd = value;
                RaisePropertyChanged("IsPopupAdd");
            }
        }


        private bool m_IsPrintStockLabel;
        public bool IsPrintStockLabel
        {
            get { return m_IsPrintStockLabel; }
            set
            {
                m_IsPrintStockLabel = value;
                RaisePropertyChanged("IsPrintStockLabel");
            }
        }

        private bool m_IsPopupSelectBatch;
        public bool IsPopupSelectBatch
        {
            get { return m_IsPopupSelectBatch;; }
            set
            {
                m_IsPopupSelectBatch = value;
                RaisePropertyChanged("IsPopupSelectBatch");
            }
        }

        private bool m_IsPopupProductWeight;
        public bool IsPopupProductWeight
        {
            get { return m_IsPopupProductWeight; }
            set
            {
                m_IsPopupProductWeight = value;
                RaisePropertyChanged("IsPopupProductWeight");
            }
        }

        private int m_PopupHeight;
        public int PopupHeight
        {
            get { return m_PopupHeight; }
            set
            {
                m_PopupHeight = value;
                RaisePropertyChanged("PopupHeight");
            }
        }


        #endregion

        /// <summary>
        /// RecieveBlank checks this after a successful receive: locked keeps ExpDate and the batch,
        /// unlocked resets them.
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

        public string IsOrderLockedText
        {
            get { return m_IsOrderLockedText; }
            set
            {
                m_IsOrderLockedText = value;

                RaisePropertyChanged("IsOrderLockedText");
            }
        }

        private string m_PopupTitle;
        public string PopupTitle
        {
            get { return m_PopupTitle; }
            set
            {
                m_PopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        private Order m_SelectedPurchaseOrder;
        /// <summary>
        /// RecieveBlank reads the order's ID, number, supplier name and received date, so this must
        /// be set before a receive runs.
        /// </summary>
        public Order SelectedPurchaseOrder
        {
            get { return m_SelectedPurchaseOrder; }
            set
            {
                m_SelectedPurchaseOrder = value;
                RaisePropertyChanged("SelectedPurchaseOrder");
            }
        }

    }

	
}
