/*
 * Handles the label-printing and stock-removal actions of the order-picking screen, plus picking a
 * non-traceable product from a chosen location. The methods share view-model state: SelectedOrder,
 * OrderDetailList, ItemIndex, PrintQty and the scan-log table m_dtScanLogs. Removals and picks
 * work on clones of the order and its detail line. Each change is written to the SMS database
 * first, and the clones replace the on-screen order and line only after those writes return at
 * least one row. Failures are mostly raised as AlertException and passed to ManageExceptions.
 * Finally blocks reset the popup, the quantity fields or the loading screen.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Xamarin.Forms;
using System.Linq;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>
	/// OrderPickingPageModel
	/// </summary>
	public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
	{
		/// <summary>
		/// SelectCustomerLabel
		/// </summary>
		public async void SelectCustomerLabel()
		{
			// Both the printing feature and the printer must be available; otherwise control skips
			// to the alert at the end of the method.
			if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
			{
				Guid gScanLogGroupID = new Guid();
				int intQty;

				// A fresh group ID per call, stored on every scan-log row below and passed to the
				// print call, ties this batch of labels together.
				gScanLogGroupID = Guid.NewGuid();
				// A missing, zero or negative PrintQty is raised to one label, so the loop below
				// always adds at least one row.
				intQty = Converters.ConvertToInteger(PrintQty);
				if (intQty < 1)
				{
					intQty = 1;
				}

				// The table is shared across calls, so it is emptied before being filled; the
				// finally block empties it again afterwards.
				m_dtScanLogs.Clear();

				// This check runs outside the try, so an alert is shown instead of raising from
				// this async void method.
				if (SelectedTransactionPC == null)
				{
					await Alert("Alert", "PC not selected!", "Ok");
					return;
				}
				// The configured printer is the default; a printer found by the selected PC's name
				// takes its place.
				int intPrinterID = AppSettings.Instance.MobileLabelPrinterID;
				MobileLabelPrinter PrinterName = DBSQLMobileLabelPrinter.GetMobilePrinterByNote(
					MyDeclaration.SQLConnectionString, SelectedTransactionPC.fldTransactionPCName);
				if (PrinterName != null)
				{
					intPrinterID = PrinterName.MobileLabelPrinterID;
				}
				// The PCS connection is used for the scan-log insert; the SMS connection opened
				// inside it is closed before the rows are built.
				using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					await scConnection.OpenAsync();
					try
					{

						using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
						{
							await scConnectionSMS.OpenAsync();
							try
							{

								// Matches only when ScanLogCode equals the upper-cased product
								// code, so a lower-case ScanLogCode finds no line.
								SMSOrderDetail SelectedOrderDetail = OrderDetailList.FirstOrDefault(o => o.ProductCode.ToUpper().Equals(ScanLogCode));
								if (SelectedOrderDetail != null)
								{
									// The scanned line's carton count rises by the label quantity
									// and is saved immediately on the SMS connection.
									SelectedOrderDetail.OrdersDetailCartonCount += intQty;
									DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, SelectedOrderDetail);
								}

								// The line described as freight also has its carton count raised
								// by the same quantity.
								SMSOrderDetail CustomerOrderDetail = OrderDetailList.FirstOrDefault(o => o.ProductDescription.ToUpper().Equals("FREIGHT"));
								if (CustomerOrderDetail != null)
								{
									CustomerOrderDetail.OrdersDetailCartonCount += intQty;
									// The freight count is capped at eight, e.g. 6 + 3 gives 9,
									// which is stored as 8.
									if (CustomerOrderDetail.OrdersDetailCartonCount > 8)
									{
										CustomerOrderDetail.OrdersDetailCartonCount = 8;
									}
									DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, CustomerOrderDetail);
								}
								// Recomputes the total carton figure after both lines have
								// changed.
								TotalCartonCount();
							}
							finally
							{
								// These SMS updates are saved before the scan logs are inserted,
								// so an error in the insert does not undo them.
								scConnectionSMS.Close();
							}
						}

						// Rows are flagged as received only when the default site is HOBART,
						// compared without regard to case.
						int intScanLogReceived = 0;
						if (AppSettings.Instance.DefaultSite.ToUpper() == "HOBART")
						{
							intScanLogReceived = 1;
						}


						// One scan-log row per label, each with quantity 1 and its own ID. With a
						// quantity of 3, three rows share the same group ID.
						for (int i = 0; i < intQty; i++)
						{
							DataRow drScanLog = m_dtScanLogs.NewRow();
							drScanLog["ScanLogID"] = Guid.NewGuid();
							drScanLog["ScanLogDate"] = DateTime.Now;
							drScanLog["ProductCode"] = ScanLogCode;
							drScanLog["ProductQty"] = 1;
							drScanLog["ProductWgt"] = 0;
							drScanLog["ScanLogMachine"] = AppSettings.Instance.DeviceName;
							drScanLog["ScanLogGroup"] = gScanLogGroupID;
							drScanLog["ScanLogGroupID"] = 0;
							drScanLog["ScanLogExpDate"] = DateTime.Now;
							drScanLog["OrderID"] = SelectedOrder.OrderID;
							drScanLog["fldTransactionID"] = -99;
							drScanLog["ScanLogReceived"] = intScanLogReceived;
							drScanLog["ScanLogDispatched"] = 0;
							drScanLog["ScanLogValidated"] = 0;
							m_dtScanLogs.Rows.Add(drScanLog);
						}

						// Writes every row built above into xScanLog on the PCS connection in one
						// bulk operation.
						SqlBulkOperations.BulkInsert(scConnection, "xScanLog", new string[] { "ScanLogID" }, new string[] { "ScanLogID" }, m_dtScanLogs);

						// print
						PrintCustomerScanLogGroup(intPrinterID, gScanLogGroupID);

						//Reset Qty
						PrintQty = "1";
						// The quantity reset and popup close run only after a successful print
						// request; on error the popup stays open.
						PopupClose();
					}
					catch (Exception ex)
					{
						await ManageExceptions(ex, "An error has occured!", true);
					}
					finally
					{
						scConnection.Close();
						// Leaves the shared scan-log table empty whether the insert succeeded or
						// failed.
						m_dtScanLogs.Clear();
					}
				}
				// Returns so that the "Printing unavailable" alert below is shown only when
				// printing is off.
				return;
			}
			// Reached only when mobile printing or the printer is unavailable; an alert is shown
			// instead of raising from this async void method.
			await Alert("Alert", "Printing unavailable!", "Ok");
		}

		/// <summary>
		/// Sends a production-request print job for the line at ItemIndex, optionally asking for
		/// the quantity first. The finally block resets PrintQty and closes the popup on every
		/// exit, including a cancelled prompt.
		/// </summary>
		public async void PrintProductionRequestLabel()
		{
			try
			{
				if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
				{
					// When prompting is on, the entered number replaces PrintQty; cancelling or
					// entering zero or less ends the method without printing.
					if (m_blnPromptPrintQty)
					{
						int intResult = await InputNumber("Print Production Request Label",
							"Enter Print Qty here...", "", "Ok", "Cancel");

						if (intResult > 0)
						{
							PrintQty = intResult.ToString();
						}
						else
						{
							return;
						}
					}
					// The same clamp as the customer label: anything below one prints one label.
					int intQty = Converters.ConvertToInteger(PrintQty);
					if (intQty < 1)
					{
						intQty = 1;
					}
					// The label data is the order ID and product ID joined by a hyphen, e.g. order
					// 1234 and product 56 give "1234-56".
					string strData = OrderDetailList[ItemIndex].OrderID.ToString() + "-" + OrderDetailList[ItemIndex].ProductID.ToString();

					// A job ID below one is treated as a failed insert and raised as an alert.
					int intPrintJobID = DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, strData, m_strPickingOrderProductionRequestPrintLabel, intQty);

					if (intPrintJobID < 1)
					{
						throw new AlertException("SQL Error: Unable to insert mobile printer job for Production Request Label!");
					}

					await Alert("Alert", "Production Request Label sent to the Printer!", "Ok");
				}
				else
				{
					// Raised rather than alerted directly, so it passes through the same exception
					// handling and finally block.
					throw new AlertException("Printing unavailable!");
				}
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex, "An error has occured!", true);
			}
			finally
			{
				//Reset Qty
				PrintQty = "1";
				PopupClose();
			}
		}

		/// <summary>
		/// Removes one picked carton, identified by serial number, from the selected order. It
		/// reverses the line's quantity, weight and carton counts, returns the transaction to
		/// stock, and removes the serial from the line's note.
		/// </summary>
		public async void RemoveCartonAsync(ProductBarcodeEntity objBarcode)
		{
			try
			{
				// Barcodes without a separate serial number use the whole barcode as the serial.
				if (objBarcode.ProductSerialNo == null)
				{
					objBarcode.ProductSerialNo = objBarcode.FullBarcode;
				}

				string strSerialNo = objBarcode.ProductSerialNo;
				// Answering No skips all work; the finally block still clears RemoveSerialNo.
				if (await Alert("Alert", "Are you sure you want to REMOVE the serial number (" + strSerialNo + ")?", "Yes", "No"))
				{

					await ScreenLoading("Removing Serial No");

					if (SelectedOrder == null)
					{
						throw new AlertException("Please select an Order!");
					}

					long lngID = Converters.ConvertToLong(strSerialNo);
					Transaction trSerialNo = null;
					// Without a product code the serial is parsed as a transaction ID; otherwise
					// the lookup uses the whole barcode entity.
					if (objBarcode.ProductCode == null)
					{
						trSerialNo = DBSQLTransaction.GetTransactionByID(MyDeclaration.SQLConnectionString, lngID);
					}
					else
					{
						trSerialNo = DBSQLTransaction.GetTransactionByID(MyDeclaration.SQLConnectionString, objBarcode);
					}                    

					if (trSerialNo == null)
					{
						throw new AlertException("Serial No (" + objBarcode.ProductSerialNo + ") not found!");
					}

					string strProductCode = trSerialNo.ProductCode;
					decimal decQty = trSerialNo.TransactionNetWeight;
					int intPcs = trSerialNo.TransactionPieces;
					int intStdCtn = 1;

					// From here the transaction's own ID is used as the serial, so the note check
					// and note removal match the stored ID.
					lngID = trSerialNo.TransactionID;
					strSerialNo = trSerialNo.TransactionID.ToString();

					if (strProductCode == null)
					{
						throw new AlertException("Product Code is null!");
					}

					// The order is cloned so SelectedOrder keeps its old counts until every write
					// below has returned a row.
					SMSOrder objPOTemp = SelectedOrder.Clone();

					decQty = trSerialNo.TransactionNetWeight;
					intPcs = trSerialNo.TransactionPieces;

					SMSOrderDetail objOrderDetailTemp = null;

					// If the product is not on the screen's list, its line is read from the SMS
					// database; in that case it is inserted at the top of the list at the end.
					int intOrder = FindProduct(strProductCode);
					if (intOrder < 0)
					{
						// product not in the order, remove the serial no from it's own line if needed
						objOrderDetailTemp = DBSQLSMSOrderDetail.GetPickOrderDetailByID(
							MyDeclaration.SQLSMSConnectionString, objPOTemp.OrderID, strProductCode);
					}
					else
					{
						// Cloned so the displayed line is unchanged until the writes succeed.
						objOrderDetailTemp = OrderDetailList[intOrder].Clone();

						PromptLocked(intOrder);
					}

					if (objOrderDetailTemp == null)
					{
						throw new AlertException("Product (" + strProductCode + ") can not be found in order!");
					}

					// The serial must appear under "SERIAL NO" in the line's note, or nothing is
					// changed.
					if (!CheckExistsInNote("SERIAL NO", objOrderDetailTemp.OrderItemNote, strSerialNo))
					{
						throw new AlertException("Serial No (" + strSerialNo + ") can not be found in order!");
					}

					string strItem = ReturnItemType(objOrderDetailTemp);

					// Piece-counted lines drop by the transaction's pieces; other lines drop by
					// one carton. A PCS carton of 12 pieces lowers the quantity by 12.
					if (strItem == "PCS")
					{
						intStdCtn = intPcs;
					}

					// Guards a PCS transaction with zero or negative pieces, so at least one unit
					// is removed.
					if (intStdCtn <= 0)
					{
						intStdCtn = 1;
					}

					// Quantity and weight are clamped at zero, e.g. a quantity of 3 minus 12
					// pieces is stored as 0, not -9.
					objOrderDetailTemp.OrderItemQuantity -= intStdCtn;
					if (objOrderDetailTemp.OrderItemQuantity < 0)
					{
						objOrderDetailTemp.OrderItemQuantity = 0;
					}

					objOrderDetailTemp.OrderItemWeight -= decQty;
					if (objOrderDetailTemp.OrderItemWeight < 0)
					{
						objOrderDetailTemp.OrderItemWeight = 0.0M;
					}
					// Carton counts are refreshed from the database before being decremented. The
					// decrement happens only when automatic carton counting is on, and each count
					// is clamped at zero.
					if (strItem != "PCS" || m_blnCartonCountIncrement)
					{
						objOrderDetailTemp.GetCartonCounts(AppSettings.Instance.SQLSMSConnectionString);
						objPOTemp.GetLatestCounts(AppSettings.Instance.SQLSMSConnectionString);

						if (AppSettings.Instance.PCSOrderPickingAutoCartonCount == true)
						{
							objOrderDetailTemp.OrdersDetailCartonCount -= 1;
							if (objOrderDetailTemp.OrdersDetailCartonCount < 0)
							{
								objOrderDetailTemp.OrdersDetailCartonCount = 0;
							}
							objOrderDetailTemp.OrdersDetailCartonPicked -= 1;
							if (objOrderDetailTemp.OrdersDetailCartonPicked < 0)
							{
								objOrderDetailTemp.OrdersDetailCartonPicked = 0;
							}

							objPOTemp.OrderCartonCount -= 1;
							if (objPOTemp.OrderCartonCount < 0)
							{
								objPOTemp.OrderCartonCount = 0;
							}
						}
					}

					// mark the transaction as stock
					DBSQLTransaction.MarkTransactionAsUnSold(lngID);

					// Replacement products are recorded in the note with an "S" prefix, so the
					// same prefixed text is removed. The success message keeps the unprefixed
					// serial.
					string strTemp = strSerialNo;
					if (objOrderDetailTemp.ProductReplacementCodes.Contains(strProductCode))
					{
						strTemp = "S" + strTemp;
					}

					// remove from the summary
					objOrderDetailTemp.OrderItemNote = RemoveFromOrderNote(objOrderDetailTemp.OrderItemNote, "SERIAL NO", strTemp);
					// Each write must report at least one affected row; otherwise an alert stops
					// the sequence, leaving earlier writes in place.
					if (DBSQLSMSOrderDetail.UpdateOrderDetail(MyDeclaration.SQLSMSConnectionString, objOrderDetailTemp) < 1)
					{
						throw new AlertException("Unable to clear Order Detail row!");
					}

					// The line is marked as not picked, both in memory and in the database,
					// because it is no longer complete.
					objOrderDetailTemp.ProductPick = false;
					if (DBSQLSMSOrderDetail.UnComplete(MyDeclaration.SQLSMSConnectionString, objOrderDetailTemp.OrderID, objOrderDetailTemp.ProductID) < 1)
					{
						throw new AlertException("Unable to clear Order Detail row!");
					}

					// Saves the order-level carton counts taken from the cloned order.
					if (DBSQLSMSOrder.UpdateCartonCounts(MyDeclaration.SQLSMSConnectionString, objPOTemp) < 1)
					{
						throw new AlertException("Unable to update carton counts!");
					}

					// Refreshes the line's change state, description and lock before it replaces
					// or joins the displayed list.
					objOrderDetailTemp.Changed();
					objOrderDetailTemp.SetDescription();
					LockLineItem(objOrderDetailTemp);
					if (intOrder > -1)
					{
						OrderDetailList[intOrder] = objOrderDetailTemp;
					}
					else
					{
						OrderDetailList.Insert(0, objOrderDetailTemp);
					}

					// The updated clone becomes the selected order only after all database writes
					// have succeeded.
					SelectedOrder = objPOTemp;
					objPOTemp = null;
					objOrderDetailTemp = null;
					strTemp = null;
					await SuccessAlert("Alert", "Successfully Removed (" + strSerialNo + ") from order!", "OK");
				}
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex, "An error has occured!", true);
			}
			finally
			{
				// Runs on every exit, including No and errors, hiding the loading screen and
				// clearing the serial entry.
				ScreenFinished();
				RemoveSerialNo = "";
			}
		}

		/// <summary>
		/// Remove Pallet
		/// </summary>
		/// <param name="strPalletNo">strPalletNo</param>
		public async void RemovePalletAsync(string strPalletNo)
		{
			try
			{
				// Answering No skips all work; the finally block still clears RemoveSerialNo.
				if (await Alert("Alert", "Are you sure you want to REMOVE the pallet number (" + strPalletNo + ")?", "Yes", "No"))
				{
					await ScreenLoading("Removing Pallet");

					if (SelectedOrder == null)
					{
						throw new AlertException("Please select a Purchase Order!");
					}

					// Collects each order line touched by the pallet, so the note cleanup below
					// runs once per line.
					List<string> lstProductCodes = new List<string>();

					long lngPalletNo = Converters.ConvertToLong(strPalletNo);

					// Returns one row per sold item on the pallet, keyed by column names such as
					// ProductCode and TransactionPieces. An empty result stops the removal.
					List<Dictionary<string, object>> listSoldPallet = DBSQLSMSOrder.GetSoldPalletSummary(MyDeclaration.SQLConnectionString, lngPalletNo);

					if (listSoldPallet.Count == 0)
					{
						throw new AlertException("Pallet (" + strPalletNo + ") details not found!");
					}

					SMSOrderDetail objOrderDetailTemp = null;
					// The order is cloned and written back once, after every pallet row has been
					// processed.
					SMSOrder objPOTemp = SelectedOrder.Clone();


					foreach (Dictionary<string, object> drSoldPallet in listSoldPallet)
					{
						string strProductCodeTemp = drSoldPallet["ProductCode"].ToString();

						int intOrder = FindProduct(strProductCodeTemp);
						if (intOrder < 0)
						{
							// product not in the order, remove the serial no from it's own line if needed
							objOrderDetailTemp = DBSQLSMSOrderDetail.GetPickOrderDetailByID(
								MyDeclaration.SQLSMSConnectionString, objPOTemp.OrderID, strProductCodeTemp);
						}
						else
						{
							// Read back rather than cloned from the list, so a further row of the same
							// line starts from the reduction already saved.
							objOrderDetailTemp = DBSQLSMSOrderDetail.GetPickOrderDetailByID(
								MyDeclaration.SQLSMSConnectionString, objPOTemp.OrderID, OrderDetailList[intOrder].ProductCode);

							// Applies the line-lock prompt for lines already shown on screen.
							PromptLocked(intOrder);
						}

						// Rows whose product has no order line, or whose pallet is not in the
						// line's note, are skipped rather than failing the whole pallet.
						if (objOrderDetailTemp != null)
						{
							decimal decQty = Converters.ConvertToDecimal(drSoldPallet["ProductQuantity"].ToString());
							decimal decWeight = Converters.ConvertToDecimal(drSoldPallet["ProductWeight"].ToString());
							decimal decPcs = Converters.ConvertToDecimal(drSoldPallet["TransactionPieces"].ToString());
							long lngTransactionID = Converters.ConvertToLong(drSoldPallet["TransactionID"].ToString());
							// Only lines whose note lists this pallet under "PALLET NO" are
							// reduced.
							if (CheckExistsInNote("PALLET NO", objOrderDetailTemp.OrderItemNote, strPalletNo))
							{
								string strItem = ReturnItemType(objOrderDetailTemp);

								// As in the carton removal, PCS lines use pieces, and a value of
								// zero or less is raised to one. A row with 0 quantity and 0
								// pieces still removes one unit.
								if (strItem == "PCS")
								{
									decQty = decPcs;
								}

								if (decQty <= 0)
								{
									decQty = 1M;
								}

								objOrderDetailTemp.OrderItemQuantity -= decQty;

								if (objOrderDetailTemp.OrderItemQuantity < 0)
								{
									objOrderDetailTemp.OrderItemQuantity = 0;
								}

								objOrderDetailTemp.OrderItemWeight -= decWeight;

								if (objOrderDetailTemp.OrderItemWeight < 0)
								{
									objOrderDetailTemp.OrderItemWeight = 0.0M;
								}

								// Unlike the single-carton removal, these decrements do not depend
								// on the automatic carton-count setting. The line's counts are
								// refreshed first, then each drops by one and is clamped at zero.
								if (strItem != "PCS" || m_blnCartonCountIncrement)
								{
									objOrderDetailTemp.GetCartonCounts(AppSettings.Instance.SQLSMSConnectionString);
									objPOTemp.GetLatestCounts(AppSettings.Instance.SQLSMSConnectionString);

									objOrderDetailTemp.OrdersDetailCartonCount -= 1;
									if (objOrderDetailTemp.OrdersDetailCartonCount < 0)
									{
										objOrderDetailTemp.OrdersDetailCartonCount = 0;
									}

									objOrderDetailTemp.OrdersDetailCartonPicked -= 1;
									if (objOrderDetailTemp.OrdersDetailCartonPicked < 0)
									{
										objOrderDetailTemp.OrdersDetailCartonPicked = 0;
									}
								}

								// remove from the summary
								if (DBSQLSMSOrderDetail.UpdateOrderDetail(MyDeclaration.SQLSMSConnectionString, objOrderDetailTemp) < 1)
								{
									// Each row's reduction is saved at once, so the next row for
									// the same line reads it back.
									throw new AlertException("Unable to remove from Order Detail row!");
								}

								// Codes are added once, so a line with several pallet rows is
								// cleaned up once.
								if (!lstProductCodes.Contains(objOrderDetailTemp.ProductCode))
								{
									lstProductCodes.Add(objOrderDetailTemp.ProductCode);
								}
							}
						}
					}

					// The pallet returns to stock only after every row has been processed.
					DBSQLPallet.MarkPalletAsUnSold(lngPalletNo);

					// One pallet comes off the order count, clamped at zero, and is saved with the
					// carton counts.
					objPOTemp.OrderPalletCount -= 1;
					if (objPOTemp.OrderPalletCount < 0)
					{
						objPOTemp.OrderPalletCount = 0;
					}

					if (DBSQLSMSOrder.UpdateCartonCounts(MyDeclaration.SQLSMSConnectionString, objPOTemp) < 1)
					{
						throw new AlertException("Unable to update carton counts!");
					}

					SelectedOrder = objPOTemp;

					// Second pass: each touched line is read back with its saved reductions, and
					// the pallet is removed from its note. Both branches read the line from the
					// database by the collected code.
					foreach (string str in lstProductCodes)
					{
						int intOrder = FindProduct(str);
						if (intOrder < 0)
						{
							// product not in the order, remove the serial no from it's own line if needed
							objOrderDetailTemp = DBSQLSMSOrderDetail.GetPickOrderDetailByID(
								MyDeclaration.SQLSMSConnectionString, objPOTemp.OrderID, str);
						}
						else
						{
							objOrderDetailTemp = DBSQLSMSOrderDetail.GetPickOrderDetailByID(
								MyDeclaration.SQLSMSConnectionString, objPOTemp.OrderID, str);
						}

						// Replacement lines record the pallet with an "S" prefix, so the prefixed
						// text is removed.
						string strTemp = strPalletNo;
						if (objOrderDetailTemp.ProductReplacementCodes.Contains(objOrderDetailTemp.ProductCode))
						{
							strTemp = "S" + strPalletNo;
						}

						// remove from the summary
						objOrderDetailTemp.OrderItemNote = RemoveFromOrderNote(objOrderDetailTemp.OrderItemNote, "PALLET NO", strTemp);
						if (DBSQLSMSOrderDetail.UpdateOrderDetail(MyDeclaration.SQLSMSConnectionString, objOrderDetailTemp) < 1)
						{
							throw new AlertException("Unable to remove from Order Detail row!");
						}

						// The line is marked not picked and refreshed, then replaces its list
						// entry or is inserted at the top.
						objOrderDetailTemp.ProductPick = false;
						if (DBSQLSMSOrderDetail.UnComplete(MyDeclaration.SQLSMSConnectionString, objOrderDetailTemp.OrderID, objOrderDetailTemp.ProductID) < 1)
						{
							throw new AlertException("Unable to clear Order Detail row!");
						}

						objOrderDetailTemp.Changed();
						objOrderDetailTemp.SetDescription();
						LockLineItem(objOrderDetailTemp);
						if (intOrder > -1)
						{
							OrderDetailList[intOrder] = objOrderDetailTemp;
						}
						else
						{
							OrderDetailList.Insert(0, objOrderDetailTemp);
						}
					}

					objPOTemp = null;
					objOrderDetailTemp = null;
					await SuccessAlert("Alert", "Successfully Removed (" + strPalletNo + ") from order!", "OK");

				}
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex, "An error has occured!", true);
			}
			finally
			{
				ScreenFinished();
				RemoveSerialNo = "";
			}
		}

        /// <summary>
        /// ProcessNonTraceable
        /// </summary>
        /// <param name="pbeBarcode">pbeBarcode</param>
        /// <param name="blnAllowOverTransfer">blnAllowOverTransfer</param>
        /// <returns>Task</returns>
        public async Task ProcessNonTraceable(ProductBarcodeEntity pbeBarcode, bool blnAllowOverTransfer = true)
		{
			// Both connections open before the try, so an open failure reaches the caller's await
			// instead of ManageExceptions.
			using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
			{
				await scConnectionSMS.OpenAsync();
				using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					await scConnectionPCS.OpenAsync();
					await ScreenLoading("Loading...");
					try
					{
						// A source stock location is required, because stock is checked and picked
						// from PreviousLocation.
						if (PreviousLocation == null)
						{ 
							throw new AlertException("No Stock location selected");
						}
						bool blnAllowDecimal = false;
						Product objProduct;

						// The entered quantity must be at least one; it replaces the barcode's own
						// quantity later.
						int intQty = Converters.ConvertToInteger(EANQty);

						if (intQty <= 0)
						{
							throw new AlertException("Quantity entered is invalid!");
						}

						// The product comes from the local database; ProductWeightBase decides
						// whether decimal quantities are allowed in the check below.
						objProduct = App.Database.GetProduct(pbeBarcode.ProductCode);
						if (objProduct == null)
						{
							throw new AlertException("The Product could not be found, Please download data if needed.");
						}
						else
						{
							if (objProduct.ProductWeightBase.HasValue)
							{
								blnAllowDecimal = objProduct.ProductWeightBase.Value;
							}
						}

						// Runs with the barcode's own quantity, weight and pieces, before
						// ProductQty is overwritten by the entered quantity.
						await CheckOrderDetailNoSO(scConnectionSMS, pbeBarcode.ProductCode,blnAllowDecimal,pbeBarcode.ProductQty,pbeBarcode.ProductWeight,pbeBarcode.Pieces);

						// Sets the shared ItemIndex, which later code, such as the
						// production-request label, uses to pick its line.
						ItemIndex = FindProduct(pbeBarcode.ProductCode);

						if (ItemIndex == -1)
						{
							throw new AlertException("The Product (" + pbeBarcode.ProductCode + ") could not be found in the Order!");
						}

						// Clones are picked into and saved, and replace the originals only after
						// both updates return rows.
						SMSOrderDetail tempOrderDetail = OrderDetailList[ItemIndex].Clone();
						SMSOrder tempOrder = SelectedOrder.Clone();

						pbeBarcode.ProductQty = intQty;

						// For IsMelrelin no weight is recorded; otherwise a missing weight is
						// derived from the fixed weight, e.g. 2.5 kg × 4 gives 10 kg.
						if (!IsMelrelin)
						{
							if (pbeBarcode.ProductWeight <= 0)
							{
								if (objProduct.ProductFixWeight.HasValue)
								{
									pbeBarcode.ProductWeight = objProduct.ProductFixWeight.Value * pbeBarcode.ProductQty;
								}
							}
						} else
						{
							pbeBarcode.ProductWeight = 0.0M;
						}

						bool bIsOverTransfer = false;
						// Stock on hand at the chosen location. Asking for 5 with 3 in stock
						// either asks to continue or stops, depending on AllowOverNonTraceable.
						int intProductCurrentStock = NonTraceable.GetCurrentStock(scConnectionPCS, pbeBarcode.ProductCode, PreviousLocation.PalletLocationID);
						if (intQty > intProductCurrentStock)
						{
							if (AllowOverNonTraceable)
							{
								bIsOverTransfer = await YesNoError("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to pick! Do you wish to continue?", "Yes", "No");
								if (!bIsOverTransfer)
								{
									// Returning here still runs the finally block, which closes
									// both connections and the loading screen.
									return;
								}								
							}
							else
							{
								await Alert("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to pick!", "Ok");
								return;
							}
						}
						// The clones passed here are the same objects written to the database
						// below.
						if (!NonTraceable.PickCarton(scConnectionPCS, pbeBarcode, tempOrder, tempOrderDetail, PreviousLocation.PalletLocationID, bIsOverTransfer))
						{
							throw new AlertException("The Product (" + pbeBarcode.ProductCode + ") could not be picked!");
						}

						// Either update returning no rows raises an alert before the in-memory
						// order is changed.
						if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, tempOrderDetail) < 1)
						{
							throw new AlertException("Unable to update Order Detail row!");
						}
						if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, tempOrder) < 1)
						{
							throw new AlertException("Unable to update carton counts!");
						}

						// all good, save the new changes to the main order, mark as changed
						OrderDetailList[ItemIndex] = tempOrderDetail;
						// The clones now stand as the selected order and line. The barcode is
						// cleared so it is not processed again.
						SelectedOrder = tempOrder;

						tempOrder = null;
						tempOrderDetail = null;
						CurrentBarcode = null;

						// Label data is the order ID and product code joined by "|", e.g.
						// "1234|ABC".
						string strLabelData = OrderDetailList[ItemIndex].OrderID.ToString() + "|" +
							OrderDetailList[ItemIndex].ProductCode;

						// The customer-order label is printed only when IsCyreBex is set.
						if(IsCyreBex)
						{
							PrintLabel(strLabelData, "CustomerOrder");
						}

						// Checks the updated line's picked state, then moves the selection back to
						// the first entry.
						CheckOrderPicked(OrderDetailList[ItemIndex]);

						SelectFirstIndex();

						// Closes the popup and resets the quantity field to one for the next scan.
						IsPopup = false;
						EANQty = "1";

						EmitSuccess();
					}
					catch (Exception ex)
					{
						await ManageExceptions(ex, "An error has occured!", true);
					}
					finally
					{
						// Both connections close and the loading screen ends whether the pick
						// succeeded, failed or was declined.
						scConnectionPCS.Close();
						scConnectionSMS.Close();						
						ScreenFinished();
					}
				}
			}
		}
	}
}
