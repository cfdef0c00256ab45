/*
 * Caches received cartons for the selected purchase order, both in memory and through
 * App.Database. CacheScan takes one barcode through batch, temperature, date, weight and quantity
 * checks, finds the matching order line, and builds a CacheTransaction. It adds the scan to that
 * line's received totals, then saves a CacheOrderDetail and the transaction while keeping
 * m_lstCacheOrderDetails and m_lstCacheTransactions in step. CachePalletRemote does the same for
 * each carton of a remote pallet, after inserting a pallet row that it deletes again if an
 * exception occurs. GetCacheData reloads those lists and restores line totals, and DeleteCacheData
 * empties both storage and memory.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Linq;
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views;
using FreshMvvm;
using Plugin.SimpleAudioPlayer;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
		public async Task CacheScan(ProductBarcodeEntity barcode)
		{
			// The loading screen is raised before the try, so the outer finally calls
			// ScreenFinished on every path, including the early return when CheckOrderDetailAsync
			// refuses the scan.
			await ScreenLoading("Please wait");

			try
			{
				// The connection serves the batch check, the received-date update and the order
				// detail check; the inner finally closes it even when an exception goes on to the
				// outer catch blocks.
				using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					await scConnection.OpenAsync();

					try
					{
						string strProductCode = barcode.ProductCode;
						string strProductGrade = barcode.GradeCode;
						string strPackageCode = barcode.ProductPackage;
						string strEANBarcode = barcode.ProductEANBarcode;

						// The price is worked out before any validation, so it is computed even
						// for scans that are rejected afterwards.
						decimal decProductPrice = GetPrice(strProductCode, barcode);

                        // These default to the page's ProdDate and ExpDate; the dates the barcode
                        // carries, or a positive shelf offset, replace them below.
                        DateTime dtProductionDate = ProdDate;
                        DateTime dtExpiryDate = ExpDate;
                        int intExpiryOffset = 0;

						// A null ProductWeightBase on the barcode counts as not weight-based.
						bool blnProductWeightBase = false;
						if (barcode.ProductWeightBase != null)
						{
							blnProductWeightBase = (bool)barcode.ProductWeightBase;
						}

						// Check for errors
						CheckExpProdDate();

						// The message is phrased as a yes/no question because the
						// PurchaseOrderException catch opens popup 1 when the user answers Yes.
						if (string.IsNullOrWhiteSpace(BatchNo))
						{
							throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
						}

						// This runs only after the batch number is known to be non-blank, and it
						// uses the already opened connection.
						await CheckNewBatch(scConnection, strProductCode);

						if (string.IsNullOrWhiteSpace(Temperature))
						{
							throw new AlertException("Order Temperature Invalid!");
						}

						decimal decTemperature = Converters.ConvertToDecimal(Temperature);

						// Strictly above -5 counts as fresh, so -5 gives false and -4.5 gives
						// true; GetFresh may still change this from the order line further down.
						bool blnTransactionFresh = (decTemperature > -5); // pseudo switch between frozen - fresh

						// The received date is written only when no line has received anything
						// yet, which means the first scan for the order. It runs before the line
						// lookup and the later checks, so it is written even if this scan is then
						// rejected.
						if (OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
						{
							DBSQLOrder.UpdateRecievedDate(scConnection, SelectedPurchaseOrder.OrderID, DateTime.Now);
						}

						CheckOrderDetailNoPO(scConnection, strProductCode, blnProductWeightBase, barcode.ProductQty, barcode.ProductWeight);

						// The product code is matched without regard to case; when no line
						// matches, FirstOrDefault gives null and IndexOf returns -1, which leads
						// to the alert below.
						int index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());

						if (index < 0 || index >= OrderDetailList.Count)
						{
							throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the " + "Purchase Order!");
						}

						// The production date takes its day from PackedDate, else ProductionDate,
						// else ProdDate, and its time of day from now. For example, a packed day
						// scanned at 14:05:30 gives that day at 14:05:30.
						DateTime dtNow = DateTime.Now;

						if (barcode.PackedDate != null)
						{
							DateTime dtP = (DateTime)barcode.PackedDate;

							dtProductionDate = new DateTime(dtP.Year, dtP.Month, dtP.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
						}
						else if (barcode.ProductionDate != null)
						{
							DateTime dtP = (DateTime)barcode.ProductionDate;

							dtProductionDate = new DateTime(dtP.Year, dtP.Month, dtP.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
						}
						else
						{
							DateTime dtP = ProdDate;

							dtProductionDate = new DateTime(dtP.Year, dtP.Month, dtP.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
						}

						// A UseBy on the barcode wins; otherwise GetOffset gives a day count for
						// the line, and a count of zero or less keeps the default ExpDate.
						if (barcode.UseBy != null)
						{
							dtExpiryDate = (DateTime)barcode.UseBy;
						}
						else
						{
							intExpiryOffset = await GetOffset(OrderDetailList[index], IsFrozen, scConnection, null);

							if (intExpiryOffset > 0)
							{
								dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
							}
						}

						// The order line may replace the package; strPackageCode is re-read
						// afterwards so the transaction stores the adjusted value.
						barcode.ProductPackage = GetPackage(OrderDetailList[index], barcode.ProductPackage);

						blnTransactionFresh = GetFresh(OrderDetailList[index], blnTransactionFresh);

						strPackageCode = barcode.ProductPackage;

						// The offset is recomputed as whole days between the two dates even when
						// UseBy was supplied. Production at 14:00 with expiry at midnight seven
						// days later is 6.42 days, which truncates to 6; Math.Abs keeps it
						// positive if expiry comes first.
						intExpiryOffset = (int)Math.Abs((dtExpiryDate - dtProductionDate).TotalDays);

						// The page shows the derived dates even if the weight or order detail
						// checks below then stop the scan.
						ExpiryDate = dtExpiryDate;
						PackingDate = dtProductionDate;

						// On a weight-based line the quantity is forced to 1 and the weight must
						// be positive, falling back to the fixed weight. With neither, the
						// ProductWeightException catch offers popup 4.
						if (OrderDetailList[index].OrderDetailWeightBase)
						{
							barcode.ProductQty = 1;

							if (barcode.ProductWeight <= 0)
							{
								if (barcode.ProductFixedWeight > 0)
								{
									barcode.ProductWeight = (decimal)barcode.ProductFixedWeight;
								}
								else
								{
									throw new ProductWeightException("There is no valid weight, please enter a weight.");
								}
							}
						}

						// A false result ends the scan quietly with nothing cached; the finally
						// blocks still close the connection and clear the loading screen.
						if (await CheckOrderDetailAsync(OrderDetailList[index], barcode.ProductQty, barcode.ProductWeight) == false)
						{
							return;
						}

						// Run with it

						int intTransactionPieces = 1;

						// KG and CTN lines always count one piece. Otherwise a pieces-dependent
						// barcode with Pieces above zero uses the quantity when it is above 1,
						// else Pieces: quantity 3 gives 3, and quantity 1 with Pieces 12 gives 12.
						// The cast truncates, so 2.5 becomes 2.
						string productType = ReturnItemType(OrderDetailList[index].OrderDetailItemType);

						if (productType == "KG")
						{
							intTransactionPieces = 1;
						}
						else if (productType == "CTN")
						{
							intTransactionPieces = 1;
						}
						else if (barcode.PiecesDependant && barcode.Pieces > 0)
						{
							if (barcode.ProductQty > 1)
							{
								intTransactionPieces = (int)(barcode.ProductQty);
							}
							else
							{
								intTransactionPieces = barcode.Pieces;
							}
						}
						else
						{
							intTransactionPieces = 1;
						}

						long lngLocationID = GetLocationID(barcode.ProductCategoryDescription, barcode.ProductCode);

						string strFullBarcode = barcode.FullBarcode;

						decimal decProductWeight = barcode.ProductWeight;
						decimal decProductQty = barcode.ProductQty;

						// Duplicates are detected by exact, case-sensitive comparison of the full
						// barcode against the in-memory list, before any totals change; only
						// transactions already loaded or added in this session are compared.
						if (m_lstCacheTransactions.Exists(t => t.fldExternalSerial == strFullBarcode))
						{
							throw new AlertException("The Barcode: (" + barcode.FullBarcode + ") has already been scanned!");
						}

						// ScanOrder counts from 1, one past the number already cached; ProductQty
						// truncates the decimal quantity.
						CacheTransaction ctTransaction = new CacheTransaction
						{
							fldProductCode = strProductCode,
							fldGradeCode = strProductGrade,
							fldTransactionFresh = blnTransactionFresh,
							fldPackageCode = strPackageCode,
							fldTransactionDateTime = dtProductionDate,
							fldTransactionExpiryOffset = intExpiryOffset,
							fldTransactionExpiryDate = dtExpiryDate,
							fldTransactionPieces = intTransactionPieces,
							fldTransactionExport = false,
							fldTransactionCarton = true,
							fldProductEAN = strEANBarcode,
							fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
							fldTransactionNetWeight = decProductWeight,
							fldTransactionPC = AppSettings.Instance.DeviceName,
							fldBatchID = lngBatchOutID,
							fldTransactionSold = false,
							fldExternalSerial = strFullBarcode,
							fldTransactionCustomer = "",
							fldTransactionTareWeight = 0,
							fldTrasnactionNote = "",
							fldTransactionStateID = m_lngStateID,
							fldTransactionPrice = decProductPrice,
							fldTransactionSupplier = SelectedPurchaseOrder.SupplierName + "(" + SelectedPurchaseOrder.OrderNumber + ")",
							ScanOrder = m_lstCacheTransactions.Count + 1,
							ProductQty = (int)decProductQty
						};

						// When a pallet is active the note carries its number; otherwise it stays
						// an empty string.
						if (PalletCreated)
						{
							ctTransaction.fldTrasnactionNote = PalletNo.ToString();
						}

						// The line totals are raised first so that the cache record below copies
						// the new cumulative values rather than the values before this scan.
						OrderDetailList[index].OrderDetailQtyReceived += decProductQty;
						OrderDetailList[index].OrderDetailQtyWeightReceived += decProductWeight;

						// There is one cache record per order and order line ID: it is created on
						// the first scan of a line and refreshed with the current totals on later
						// scans.
						CacheOrderDetail cacheOrderDetail = m_lstCacheOrderDetails.FirstOrDefault(o => o.OrderID == SelectedPurchaseOrder.OrderID && o.OrderDetailID == OrderDetailList[index].OrderDetailID);
						if (cacheOrderDetail == null)
						{
							cacheOrderDetail = new CacheOrderDetail
							{
								OrderDetailID = OrderDetailList[index].OrderDetailID,
								OrderID = SelectedPurchaseOrder.OrderID,
								ProductCode = OrderDetailList[index].ProductCode,
								OrderDetailQty = OrderDetailList[index].OrderDetailQty,
								OrderDetailQtyReceived = OrderDetailList[index].OrderDetailQtyReceived,
								OrderDetailQtyWeightReceived = OrderDetailList[index].OrderDetailQtyWeightReceived,
								OrderDetailItemType = OrderDetailList[index].OrderDetailItemType,
								LocationID = lngLocationID
							};

							m_lstCacheOrderDetails.Add(cacheOrderDetail);
						}
						else
						{
							cacheOrderDetail.OrderDetailQty = OrderDetailList[index].OrderDetailQty;
							cacheOrderDetail.OrderDetailQtyReceived = OrderDetailList[index].OrderDetailQtyReceived;
							cacheOrderDetail.OrderDetailQtyWeightReceived = OrderDetailList[index].OrderDetailQtyWeightReceived;
						}

						ctTransaction.CacheOrderDetailID = cacheOrderDetail.CacheOrderDetailID;
						ctTransaction.OrderID = SelectedPurchaseOrder.OrderID;

						// The order detail is saved before the transaction, and the transaction
						// joins the in-memory list before it is written.
						await App.Database.CacheOrderDetail(cacheOrderDetail);

						m_lstCacheTransactions.Add(ctTransaction);

						await App.Database.CacheTransaction(ctTransaction);

						// The summary fields show the line's cumulative totals as text.
						decimal decReceivedQty = OrderDetailList[index].OrderDetailQtyReceived;
						ReceivedQty = decReceivedQty.ToString();

						decimal decReceivedWeight = OrderDetailList[index].OrderDetailQtyWeightReceived;
						ReceivedWeight = decReceivedWeight.ToString();

						// Unless the order is locked, expiry is reset to yesterday and the batch
						// is cleared, so the next scan hits the batch-number prompt until a batch
						// is chosen again.
						if (IsOrderLocked == false)
						{
							ExpDate = DateTime.Now.AddDays(-1);
							BatchNo = null;
							SelectedBatch = null;
						}

						SetAsChanged(OrderDetailList[index]);

						// Unfocusing the entry keeps it from holding the cursor after a successful
						// scan.
						if (SelectedEntry != null)
						{
							SelectedEntry.Unfocus();
						}

						EmitSuccess();

					}
					finally
					{
						scConnection.Close();
					}
				}
			}
			catch (ProductWeightException pwe)
			{
				if (await Error("Error", pwe.Message, "Yes", "No"))
				{
					PopupShow(4);
				}
			}
			catch (PurchaseOrderException poe)
			{
				if (await Error("Error", poe.Message, "Yes", "No"))
				{
					PopupShow(1);
				}
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex, "", true);
			}
			finally
			{
				ScreenFinished();
			}
		}

		/// <summary>
		/// The connection comes from the caller and is not opened or closed here.
		/// </summary>
		public async Task CachePalletRemote(SqlConnection scConnection, long lngRemotePalletID, Pallet pPallet)
		{
			await ScreenLoading("Please wait");

			try
			{
				// If CheckPalletRemote returns false, the cartons are fetched with an empty
				// supplier code instead of the order's supplier.
				string strSupplierCode = SelectedPurchaseOrder.SupplierCode;
				if (DBSQLPalletRemote.CheckPalletRemote(scConnection, lngRemotePalletID, strSupplierCode) == false)
				{
					strSupplierCode = "";
				}

				List<PalletRemote> lstRemotes = DBSQLPalletRemote.GetPalletRemotes(scConnection, lngRemotePalletID, strSupplierCode);

				// A pallet with no cartons is rejected before any pallet row is inserted.
				if (lstRemotes.Count < 1)
				{
					throw new AlertException("Pallet Remote (" + lngRemotePalletID + ") has no valid cartons!");
				}

				// Check transaction serials

				List<string> lstDuplicates = new List<string>();

				// Every serial that is already cached is gathered first and reported in one alert,
				// so nothing is inserted when any of them repeats. The per-carton check further
				// down compares the external serial when one is present.
				foreach (var prRemote in lstRemotes)
				{
					if (m_lstCacheTransactions.Exists(t => t.fldExternalSerial == prRemote.PalletRemoteSerial))
					{
						lstDuplicates.Add(prRemote.PalletRemoteSerial);
					}
				}

				if (lstDuplicates.Count > 0)
				{
					throw new AlertException("Serials on Remote Pallet (" + lngRemotePalletID + ") have already been scanned:" + "\n\nScan: " + string.Join("\nScan: ", lstDuplicates.ToArray()));
				}

				// Get on with it

				pPallet.PalletID = await DBSQLPallet.InsertPalletAsync(scConnection, pPallet);

				// Each carton follows the single-scan path, but the product comes from the local
				// database, the quantity is fixed at 1, and the weight and dates come from the
				// remote record.
				foreach (var prRemote in lstRemotes)
				{
					// Get product again

					var pProduct = App.Database.GetProductByCode(prRemote.PalletRemoteProductCode);

					if (pProduct == null)
					{
						// productdata returns null when not found! No records, then.
						throw new AlertException("Product (" + prRemote.PalletRemoteProductCode + ") not found!");
					}

					string strProductCode = pProduct.ProductCode;
					string strProductGrade = pProduct.ProductGrade;
					string strPackageCode = pProduct.ProductPackage;
					string strEANBarcode = pProduct.ProductEANBarcode;

					int intProductQty = 1;
					decimal decProductWeight = prRemote.PalletRemoteWeight;

					// No barcode is available here, so GetPrice is called with null.
					decimal decProductPrice = GetPrice(strProductCode, null);

					DateTime dtProductionDate = prRemote.PalletRemoteDate;
					DateTime dtExpiryDate = prRemote.PalletRemoteExpDate;
					int intExpiryOffset = 0;

					bool blnProductWeightBase = false;
					if (pProduct.ProductWeightBase != null)
					{
						blnProductWeightBase = (bool)pProduct.ProductWeightBase;
					}

					// Check for errors
					CheckExpProdDate();

					if (string.IsNullOrWhiteSpace(BatchNo))
					{
						throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
					}

					await CheckNewBatch(scConnection, strProductCode);

					if (string.IsNullOrWhiteSpace(Temperature))
					{
						throw new AlertException("Order Temperature Invalid!");
					}

					decimal decTemperature = Converters.ConvertToDecimal(Temperature);

					bool blnTransactionFresh = (decTemperature > -5); // pseudo switch between frozen - fresh

					// After the first carton is counted a line has a positive received quantity,
					// so this date update can happen at most once per call.
					if (OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
					{
						DBSQLOrder.UpdateRecievedDate(scConnection, SelectedPurchaseOrder.OrderID, DateTime.Now);
					}

					CheckOrderDetailNoPO(scConnection, strProductCode, blnProductWeightBase, intProductQty, decProductWeight);

					// A carton whose product has no line in the order stops the loop with an
					// alert, and the catch block then deletes the pallet row.
					int index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());

					if (index < 0 || index >= OrderDetailList.Count)
					{
						throw new AlertException("The Product (" + strProductCode + ") could not be found in the " + "Purchase Order!");
					}

					// The remote dates are used as they are, with no time-of-day merge and no
					// GetOffset lookup; the offset is their whole-day difference.
					intExpiryOffset = (int)Math.Abs((dtExpiryDate - dtProductionDate).TotalDays);

					ExpiryDate = dtExpiryDate;
					PackingDate = dtProductionDate;

					if (OrderDetailList[index].OrderDetailWeightBase)
					{
						intProductQty = 1;

						if (decProductWeight <= 0)
						{
							if (pProduct.ProductFixWeight > 0)
							{
								decProductWeight = (decimal)pProduct.ProductFixWeight;
							}
							else
							{
								throw new ProductWeightException("There is no valid weight, please enter a weight.");
							}
						}
					}

					// A false result leaves the whole method mid-loop. Cartons cached earlier stay
					// cached, the pallet row is kept and EmitSuccess is not called.
					if (await CheckOrderDetailAsync(OrderDetailList[index], intProductQty, decProductWeight) == false)
					{
						return;
					}

					// Run with it

					int intTransactionPieces = 1;

					string productType = ReturnItemType(OrderDetailList[index].OrderDetailItemType);

					if (productType == "KG")
					{
						intTransactionPieces = 1;
					}
					else if (productType == "CTN")
					{
						intTransactionPieces = 1;
					}
					else if (pProduct.ProductPiecesDependent && pProduct.ProductPieces > 0)
					{
						if (intProductQty > 1)
						{
							intTransactionPieces = intProductQty;
						}
						else
						{
							intTransactionPieces = pProduct.ProductPieces;
						}
					}
					else
					{
						intTransactionPieces = 1;
					}

					long lngLocationID = GetLocationID(pProduct.ProductCategoryDescription, pProduct.ProductCode);

					string strFullBarcode = prRemote.PalletRemoteSerial;

					decimal decProductQty = intProductQty;

					// A non-blank external serial replaces the remote serial as the transaction's
					// barcode and as the duplicate key.
					if (string.IsNullOrWhiteSpace(prRemote.PalletRemoteExternalSerial) == false)
					{
						strFullBarcode = prRemote.PalletRemoteExternalSerial;
					}

					if (m_lstCacheTransactions.Exists(t => t.fldExternalSerial == strFullBarcode))
					{
						throw new AlertException("The Barcode: (" + strFullBarcode + ") has already been scanned!");
					}

					// The note holds the newly inserted pallet ID, and RemotePallet marks these
					// transactions apart from single scans.
					CacheTransaction ctTransaction = new CacheTransaction
					{
						fldProductCode = strProductCode,
						fldGradeCode = strProductGrade,
						fldTransactionFresh = blnTransactionFresh,
						fldPackageCode = strPackageCode,
						fldTransactionDateTime = dtProductionDate,
						fldTransactionExpiryOffset = intExpiryOffset,
						fldTransactionExpiryDate = dtExpiryDate,
						fldTransactionPieces = intTransactionPieces,
						fldTransactionExport = false,
						fldTransactionCarton = true,
						fldProductEAN = strEANBarcode,
						fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
						fldTransactionNetWeight = decProductWeight,
						fldTransactionPC = AppSettings.Instance.DeviceName,
						fldBatchID = lngBatchOutID,
						fldTransactionSold = false,
						fldExternalSerial = strFullBarcode,
						fldTransactionCustomer = "",
						fldTransactionTareWeight = 0,
						fldTrasnactionNote = pPallet.PalletID.ToString(),
						fldTransactionStateID = m_lngStateID,
						fldTransactionPrice = decProductPrice,
						fldTransactionSupplier = SelectedPurchaseOrder.SupplierName + "(" + SelectedPurchaseOrder.OrderNumber + ")",
						ScanOrder = m_lstCacheTransactions.Count + 1,
						ProductQty = (int)decProductQty,
						RemotePallet = true
					};

					OrderDetailList[index].OrderDetailQtyReceived += decProductQty;
					OrderDetailList[index].OrderDetailQtyWeightReceived += decProductWeight;

					CacheOrderDetail cacheOrderDetail = m_lstCacheOrderDetails.FirstOrDefault(o => o.OrderID == SelectedPurchaseOrder.OrderID && o.OrderDetailID == OrderDetailList[index].OrderDetailID);
					if (cacheOrderDetail == null)
					{
						cacheOrderDetail = new CacheOrderDetail
						{
							OrderDetailID = OrderDetailList[index].OrderDetailID,
							OrderID = SelectedPurchaseOrder.OrderID,
							ProductCode = OrderDetailList[index].ProductCode,
							OrderDetailQty = OrderDetailList[index].OrderDetailQty,
							OrderDetailQtyReceived = OrderDetailList[index].OrderDetailQtyReceived,
							OrderDetailQtyWeightReceived = OrderDetailList[index].OrderDetailQtyWeightReceived,
							OrderDetailItemType = OrderDetailList[index].OrderDetailItemType,
							LocationID = lngLocationID
						};

						m_lstCacheOrderDetails.Add(cacheOrderDetail);
					}
					else
					{
						cacheOrderDetail.OrderDetailQty = OrderDetailList[index].OrderDetailQty;
						cacheOrderDetail.OrderDetailQtyReceived = OrderDetailList[index].OrderDetailQtyReceived;
						cacheOrderDetail.OrderDetailQtyWeightReceived = OrderDetailList[index].OrderDetailQtyWeightReceived;
					}

					ctTransaction.CacheOrderDetailID = cacheOrderDetail.CacheOrderDetailID;
					ctTransaction.OrderID = SelectedPurchaseOrder.OrderID;

					await App.Database.CacheOrderDetail(cacheOrderDetail);

					m_lstCacheTransactions.Add(ctTransaction);

					await App.Database.CacheTransaction(ctTransaction);

					decimal decReceivedQty = OrderDetailList[index].OrderDetailQtyReceived;
					ReceivedQty = decReceivedQty.ToString();

					decimal decReceivedWeight = OrderDetailList[index].OrderDetailQtyWeightReceived;
					ReceivedWeight = decReceivedWeight.ToString();

					if (IsOrderLocked == false)
					{
						ExpDate = DateTime.Now.AddDays(-1);
						BatchNo = null;
						SelectedBatch = null;
					}

					SetAsChanged(OrderDetailList[index]);

					if (SelectedEntry != null)
					{
						SelectedEntry.Unfocus();
					}
				}

				// Success is signalled once, after every carton has been cached.
				EmitSuccess();
			}
			catch (PurchaseOrderException poe)
			{
				if (await Error("Error", poe.Message, "Yes", "No"))
				{
					PopupShow(1);
				}

				if (pPallet != null) { await DBSQLPallet.DeletePallet(scConnection, pPallet.PalletID, false); }
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex, "", true);

				if (pPallet != null)
				{
					await DBSQLPallet.DeletePallet(scConnection, pPallet.PalletID, false);
				}
			}
			finally
			{
				ScreenFinished();
			}
		}

		/// <summary>
		/// GetCacheData replaces all three lists with the stored records for the selected order.
		/// </summary>
		public async Task GetCacheData()
        {
            try
            {
                int index = -1;

                // Create AppData from existing order

                m_lstCacheOrderDetails = await App.Database.GetCacheOrderDetails(SelectedPurchaseOrder.OrderID);

                foreach (CacheOrderDetail codOrderDetail in m_lstCacheOrderDetails)
                {
                    // Cached details are matched to lines by product code, taking the first
                    // matching line rather than the order line ID. Details with no matching line
                    // are skipped, and for matched lines the stored totals overwrite the current
                    // ones.
                    index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(codOrderDetail.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());

                    if (index > -1)
                    {
                        OrderDetailList[index].OrderDetailQty = codOrderDetail.OrderDetailQty;
                        OrderDetailList[index].OrderDetailQtyReceived = codOrderDetail.OrderDetailQtyReceived;
                        OrderDetailList[index].OrderDetailQtyWeightReceived = codOrderDetail.OrderDetailQtyWeightReceived;
                    }
                }

                m_lstCacheTransactions = await App.Database.GetCacheTransactionsByOrder(SelectedPurchaseOrder.OrderID);

                m_lstCachePallets = await App.Database.GetCachePallets(SelectedPurchaseOrder.OrderID);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }

        /// <summary>
        /// DeleteCacheData removes stored records first; if any delete throws, the in-memory lists
        /// are left as they were.
        /// </summary>
        public async Task DeleteCacheData()
        {
            try
            {
                await App.Database.DeleteCacheOrderDetails(SelectedPurchaseOrder.OrderID);

                await App.Database.DeleteCacheTransactionsByOrder(SelectedPurchaseOrder.OrderID);

                await App.Database.DeleteCachePalletsByOrder(SelectedPurchaseOrder.OrderID);

                m_lstCacheOrderDetails.Clear();
                m_lstCacheTransactions.Clear();
                m_lstCachePallets.Clear();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }
    }
}
