/*
 * Implements the per-line actions of the order picking screen: editing picked quantity and weight,
 * resetting a line's pick, completing, delaying, back-ordering or cancelling a product, and
 * entering serial or pallet numbers. Most line commands work on OrderDetailList[ItemIndex], so the
 * selected index must point at a valid row when they run, and many call PromptLocked(ItemIndex)
 * before touching data. Edits to a row are made on a clone and written to the SQL databases first;
 * the clone replaces the list entry only after the writes succeed. The commands send exceptions,
 * including AlertException for expected validation failures, to ManageExceptions. Several handlers
 * switch off their own CanExecute flag while running so a second tap cannot start overlapping
 * work.
 */
using Acr.UserDialogs;
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views;
using Valtatia.Xamarin.HardwareBarcode;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Zeroes the carton counts for the selected order in both databases and in every loaded
        /// line, then recalculates the total. Exceptions from the database calls are not caught
        /// here; they reach the caller and leave the in-memory counts as they were.
        /// </summary>
        private async Task ResetCartonCounts()
        {
            // ToUpper makes the site comparison case-insensitive. The matching site uses the
            // overload with an extra 0 argument, and every other site uses the two-argument call.
            if (AppSettings.Instance.DefaultSite.ToUpper() == "HOBART")
            {
                xScanLog.ResetCartonCounts(MyDeclaration.SQLConnectionString, SelectedOrder.OrderID, 0);
            }
            else
            {
                xScanLog.ResetCartonCounts(MyDeclaration.SQLConnectionString, SelectedOrder.OrderID);
            }
            // The scan log reset above uses the main connection string; the order detail counts
            // live in the SMS database and are reset with its own connection string.
            DBSQLSMSOrder.ResetOrderDetailCounts(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
            // The loaded rows are zeroed to match the database, so the list does not need to be
            // reloaded.
            foreach (SMSOrderDetail e in OrderDetailList)
            {
                e.OrdersDetailCartonCount = 0;
            }
            await Alert("Success", "Successfully Reset Carton Counts", "OK");
            // Recomputes the order total from the rows that were just zeroed.
            TotalCartonCount();
        }


        /// <summary>
        /// Opens the edit popup for the selected row. obj is expected to be the SfListView whose
        /// swipe is closed first; any exception skips the popup and is reported instead.
        /// </summary>
        public Command<object> EditOrderDetailCommand => new Command<object>(async (obj) =>
        {
            try
            {
                // The edit fields start at zero, not at the row's current values.
                PickedQty = "0";
                PickedWeight = "0";
                (obj as SfListView).ResetSwipe(false);

                // Runs before any row data is read, so an exception from it stops the rest of the
                // setup.
                PromptLocked(ItemIndex);
                // When traceable products may be picked without a serial, the picker list for this
                // product is loaded and its first entry preselected; an empty list leaves SerialNo
                // blank.
                if (AppSettings.Instance.AcceptTraceableNoSerial)
                {
                    SerialList = DBSQLTransaction.GetExternalSerialPickerList(OrderDetailList[ItemIndex].ProductCode);
                    FilteredSerialList = SerialList;
                    if (FilteredSerialList.Count > 0)
                    {
                        SerialNo = FilteredSerialList[0].Value;
                    }
                    else
                    {
                        SerialNo = "";
                    }
                }
                // Optionally fills the non-traceable values from the ordered quantity of this
                // product.
                if (AppSettings.Instance.OrderPickingNonTraceableOrderedQty)
                {
                    SetNonTraceableByOrderedQty(OrderDetailList[ItemIndex].ProductCode);
                }
                // Shown only after all the setup above has succeeded.
                PopupShow(3);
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
        /// <summary>
        /// Saves the edited quantity and weight for the selected row. Both inputs are parsed first,
        /// and -1 is treated as the invalid-input marker, which becomes an AlertException.
        /// </summary>
        public Command UpdateOrderDetailCommand => new Command(async () =>
        {
            await ScreenLoading();
            try
            {
                decimal decPickedQty = Converters.ConvertToDecimal(PickedQty);
                decimal decPickedWeight = Converters.ConvertToDecimal(PickedWeight);

                PromptLocked(ItemIndex);
                // This is an exact comparison with -1; the quantity is checked before the weight,
                // so only the first invalid field is reported.
                if (decPickedQty == -1)
                {
                    throw new AlertException("The Picked Quantity is invalid");
                }
                if (decPickedWeight == -1)
                {
                    throw new AlertException("The Picked Weight is invalid");
                }

                //Do this so the view does not pretend the row has been updated unless it has!
                SMSOrderDetail tempOrderDetail = OrderDetailList[ItemIndex].Clone();

                // Only the clone is changed, so if the save fails the list still holds the
                // original values.
                tempOrderDetail.OrderItemQuantity = decPickedQty;
                tempOrderDetail.OrderItemWeight = decPickedWeight;
                // AdjustValues returns a count of affected rows; anything below one means nothing
                // was saved.
                if (DBSQLSMSOrderDetail.AdjustValues(MyDeclaration.SQLSMSConnectionString, tempOrderDetail) < 1)
                {
                    throw new AlertException("Unable to update Order Detail row!");
                }
                // The log receives both the original row and the adjusted clone, so it has to run
                // before the list entry is replaced.
                DBSQLLog.LogAdjustQtyWgt(OrderDetailList[ItemIndex], tempOrderDetail);
                await Alert("Success", "Successfully updated (" + tempOrderDetail.ProductCode + ")", "OK");
                tempOrderDetail.Changed();
                // The saved clone is locked before it goes into the list.
                LockLineItem(tempOrderDetail);
                // Replacing the list entry, rather than editing the existing object, is what puts
                // the saved values on screen.
                OrderDetailList[ItemIndex] = tempOrderDetail;
                tempOrderDetail = null;
                // Checks the picked state of the row now in the list, which is the saved clone.
                CheckOrderPicked(OrderDetailList[ItemIndex]);
                CloseEntry(SelectedEntry);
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


        public Command<object> ClearCommand { get; }
        /// <summary>
        /// Resets a picked line so it can be picked again, after the user confirms. Two connections
        /// are opened up front: the main one for pick, transaction, pallet and log records, and the
        /// SMS one for the order and order detail rows. The inner try handles errors during the
        /// reset itself, and the outer try catches failures in opening the connections.
        /// </summary>
        private async void Clear(object obj)
        {
            await ScreenLoading();
            (obj as SfListView).ResetSwipe(false);

            try
            {
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();
                    try
                    {
                        PromptLocked(ItemIndex);
                        // If the user answers No, nothing changes and only the finally block runs.
                        if (await Alert("Alert", "Are you sure you want to RESET the product (" + OrderDetailList[ItemIndex].ProductCode + ") pick?", "Yes", "No"))
                        {
                            //Do this so the view does not pretend the row has been updated unless it has!
                            SMSOrderDetail tempOrderDetail = OrderDetailList[ItemIndex].Clone();

                            SMSOrder tempOrder = SelectedOrder;
                            List<long> lstTransactionID;
                            // When the line has pick records on the main connection, ClearLinePick
                            // undoes them. Otherwise the serial and pallet numbers stored in the
                            // line note are used to undo the pick.
                            if (tempOrderDetail.PickCount(scConnection) > 0)
                            {
                                tempOrderDetail.ClearLinePick(scConnection, tempOrder, m_lstAbbreviatedTypes, m_blnCartonCountIncrement);
                            }
                            else
                            {
                                // Non-traceable stock is cleared by product and order only when it
                                // is not tracked per transaction.
                                if (tempOrderDetail.ProductTraceable == false && AppSettings.Instance.NonTraceablePerTransaction == false)
                                {
                                    NonTraceable.ClearPick(scConnection, tempOrderDetail.ProductCode, tempOrderDetail.OrderID);
                                }

                                // ReturnSerialNumbers reads the IDs listed under the given key in
                                // the note. For example, three serials listed give three IDs,
                                // which are marked unsold and take three off the order's carton
                                // count.
                                lstTransactionID = ReturnSerialNumbers("SERIAL NO", tempOrderDetail.OrderItemNote);
                                if (lstTransactionID.Count > 0)
                                {
                                    DBSQLTransaction.MarkTransactionsAsUnSold(scConnection, lstTransactionID);
                                    // With packet logic on, the packets and cartons linked to
                                    // those transactions are unsold as well.
                                    if (AppSettings.Instance.PacketLogicActive == true)
                                    {
                                        CartonDetails.UnSellPacketsByCarton(scConnection, lstTransactionID, SelectedOrder.OrderID);
                                        CartonDetails.UnSellCartonsByPacket(scConnection, lstTransactionID);
                                    }
                                }
                                // This runs even for an empty list, where it subtracts zero.
                                tempOrder.OrderCartonCount -= lstTransactionID.Count;
                                // Pallet numbers in the note are handled the same way, and their
                                // count comes off the order's pallet count.
                                lstTransactionID = ReturnSerialNumbers("PALLET NO", tempOrderDetail.OrderItemNote);
                                if (lstTransactionID.Count > 0)
                                {
                                    DBSQLPallet.MarkPalletAsUnSold(scConnection, lstTransactionID, OrderDetailList[ItemIndex].ProductCode, SelectedOrder.OrderID);
                                }
                                tempOrder.OrderPalletCount -= lstTransactionID.Count;
                            }
                            // The reset is logged before the clone's fields are cleared, so the
                            // log records the line as it was picked.
                            DBSQLLog.LogReset(scConnection, tempOrderDetail);
                            // The reset writes 0.1 for both quantity and weight, not 0.
                            tempOrderDetail.OrderItemQuantity = 0.1M;
                            tempOrderDetail.OrderItemWeight = 0.1M;
                            tempOrderDetail.OrdersDetailCartonCount = 0;
                            tempOrderDetail.OrdersDetailCartonPicked = 0;
                            // The serial and pallet entries are removed from the note, so a later
                            // reset of this line finds no IDs there to unsell again.
                            tempOrderDetail.OrderItemNote = ClearNoteByKey(tempOrderDetail.OrderItemNote, "SERIAL NO");
                            tempOrderDetail.OrderItemNote = ClearNoteByKey(tempOrderDetail.OrderItemNote, "PALLET NO");
                            tempOrderDetail.ProductPick = false;

                            // The order is written first, then the line, then the un-complete
                            // step. Each write must affect at least one row or an AlertException
                            // stops the sequence, and writes already made stay in place.
                            if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, tempOrder) < 1)
                            {
                                throw new AlertException("Unable to clear carton counts row!");
                            }

                            if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, tempOrderDetail) < 1)
                            {
                                throw new AlertException("Unable to clear Order Detail row!");
                            }
                            if (DBSQLSMSOrderDetail.UnComplete(scConnectionSMS, tempOrderDetail.OrderID, tempOrderDetail.ProductID) < 1)
                            {
                                throw new AlertException("Unable to unpick Order Detail row!");
                            }
                            await Alert("Alert", "Successfully Reset (" + tempOrderDetail.ProductCode + ") ready to re-pick!", "OK");
                            // The clone becomes the list entry only after all three writes have
                            // succeeded.
                            tempOrderDetail.Changed();
                            tempOrderDetail.SetDescription();
                            LockLineItem(scConnectionSMS, tempOrderDetail);
                            OrderDetailList[ItemIndex] = tempOrderDetail;
                            tempOrderDetail = null;
                            // Totals are recomputed from the updated list.
                            TotalCartonCount();
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!");
                    }
                    finally
                    {
                        // Closes both connections and ends the loading state whether the user
                        // confirmed, declined or an error occurred.
                        ScreenFinished();
                        scConnection.Close();
                        scConnectionSMS.Close();
                    }
                }
            }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
                // Needed here because the inner finally is not reached when opening a connection
                // fails.
                ScreenFinished();
            }
        }


        /// <summary>
        /// Opens a popup for the selected row once the PromptLocked check has passed.
        /// </summary>
        public Command NoProductCommand => new Command(async () =>
        {
            try
            {
                PromptLocked(ItemIndex);
                PopupShow(2);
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

        /// <summary>
        /// Marks the selected line complete in the SMS database after confirmation. PopupClose is
        /// called in both the try and the finally, so the popup also closes on a decline or an
        /// error.
        /// </summary>
        public Command ProductCompleteCommand => new Command(async () =>
        {
            await ScreenLoading();
            try
            {
                PromptLocked(ItemIndex);
                if (await Alert("Alert", "Are you sure you wish to complete this product (" + OrderDetailList[ItemIndex].ProductCode + ")?", "Yes", "No"))
                {
                    // Complete returns a count of affected rows; anything below one means nothing
                    // was updated.
                    if (DBSQLSMSOrderDetail.Complete(MyDeclaration.SQLSMSConnectionString, OrderDetailList[ItemIndex].OrderID, OrderDetailList[ItemIndex].ProductID) < 1)
                    {
                        throw new AlertException("Unable to update Order Detail row!");
                    }
                    await Alert("Success", "Successfully Picked (" + OrderDetailList[ItemIndex].ProductCode + ")!", "OK");
                    // When picked items are hidden the row is removed, which shifts later indexes,
                    // so a new selection is made straight afterwards.
                    if (m_blnShowPickedItems == false)
                    {
                        OrderDetailList.RemoveAt(ItemIndex);
                    }
                    SelectFirstIndex();
                    // Checks whether the whole order is now complete after this line.
                    CheckOrderComplete();
                }
                PopupClose();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
                PopupClose();
            }
        });
        /// <summary>
        /// Creates a same-day back order for the selected line after confirmation. The delivery
        /// date comes from FindDeliveryDate applied to the order's checkout date.
        /// </summary>
        public Command ProductDelayCommand => new Command(async () =>
        {
            await ScreenLoading();
            try
            {
                PromptLocked(ItemIndex);
                if (await Alert("Alert", "Are you sure you wish to delay this product (" + OrderDetailList[ItemIndex].ProductCode + ")?", "Yes", "No"))
                {
                    DateTime dteDeliveryDate = FindDeliveryDate(SelectedOrder.OrderCheckoutDate);
                    // The note names the source order; for example order 1234 gives "(Back Order
                    // From Order 1234)".
                    string strNote = "(Back Order From Order " + SelectedOrder.OrderID.ToString() + ")";
                    string strReason = "Product Delayed - Will be Delivered in Separate Delivery Today";
                    await CreateBackOrderAsync(OrderDetailList[ItemIndex], strNote, strReason, dteDeliveryDate, BackOrderOption.SameDayDelivery);
                }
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
        /// <summary>
        /// Same as the delay command except that FindDeliveryDate gets the checkout date plus one
        /// day (a checkout on the 10th passes the 11th) and the option is NextDayDelivery.
        /// </summary>
        public Command ProductBackOrderNextDayCommand => new Command(async () =>
       {
           await ScreenLoading();
           try
           {
               PromptLocked(ItemIndex);
               if (await Alert("Alert", "Are you sure you wish to delay this product (" + OrderDetailList[ItemIndex].ProductCode + ")?", "Yes", "No"))
               {
                   DateTime dtmOrderDate, dteDeliveryDate;
                   dtmOrderDate = SelectedOrder.OrderCheckoutDate;
                   dteDeliveryDate = FindDeliveryDate(dtmOrderDate.AddDays(1));
                   string strNote = "(Back Order From Order " + SelectedOrder.OrderID.ToString() + ")";
                   string strReason = "Product Not Available Today - On Back order for Next Working Day Delivery";
                   await CreateBackOrderAsync(OrderDetailList[ItemIndex], strNote, strReason, dteDeliveryDate, BackOrderOption.NextDayDelivery);
               }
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

        /// <summary>
        /// Back-orders the line to the date held in NoProductSelectedDate, without a confirmation
        /// prompt.
        /// </summary>
        public Command ProductBackorderSelectCommand => new Command(async () =>
        {
            await ScreenLoading();
            try
            {
                PromptLocked(ItemIndex);
                string strNote = "(Back Order From Order " + SelectedOrder.OrderID.ToString() + ")";
                // The date is written day first: two-digit day, two-digit month, then four-digit
                // year.
                string strReason = "Product Delayed - Will be Delivered on " + NoProductSelectedDate.ToString("dd/MM/yyyy");
                await CreateBackOrderAsync(OrderDetailList[ItemIndex], strNote, strReason, NoProductSelectedDate, BackOrderOption.SelectedDate);
                // The chosen date returns to now for the next use. If CreateBackOrderAsync throws,
                // this is skipped and the chosen date stays.
                NoProductSelectedDate = DateTime.Now;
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

        /// <summary>
        /// Cancels the selected line by completing it with a note that gives the reason. The
        /// question is asked and the order and product IDs are read before the try, so the finally
        /// can still use them after the row has been removed from the list.
        /// </summary>
        public Command ProductCancelCommand => new Command(async () =>
        {
            await ScreenLoading();
            bool blnAnswer = await Alert("Alert", "Are you sure you wish to cancel this product (" + OrderDetailList[ItemIndex].ProductCode + ")?", "Yes", "No");
            long lngOrderID = OrderDetailList[ItemIndex].OrderID;
            long lngProductID = OrderDetailList[ItemIndex].ProductID;
            try
            {
                PromptLocked(ItemIndex);
                if (blnAnswer)
                {
                    string strNote = OrderDetailList[ItemIndex].OrderItemNote;
                    string strReason = "Product Not Available - Will Contact You When Available";
                    // A line with some quantity or weight already picked gets a "Not Enough"
                    // prefix in the note; a line with nothing picked gets only the reason.
                    if (OrderDetailList[ItemIndex].OrderItemQuantity > 0 || OrderDetailList[ItemIndex].OrderItemWeight > 0)
                    {
                        strNote = strNote + " (Not Enough -  " + strReason + ")";
                    }
                    else
                    {
                        strNote = strNote + " (" + strReason + ")";
                    }
                    // This overload of Complete also stores the new note.
                    if (DBSQLSMSOrderDetail.Complete(MyDeclaration.SQLSMSConnectionString, OrderDetailList[ItemIndex].OrderID, OrderDetailList[ItemIndex].ProductID, strNote) < 1)
                    {
                        throw new AlertException("Unable to update Order Detail row!");
                    }

                    // The loaded row is marked picked directly because it is not replaced by a
                    // reloaded copy.
                    OrderDetailList[ItemIndex].ProductPick = true;
                    if (m_blnShowPickedItems == false)
                    {
                        OrderDetailList.RemoveAt(ItemIndex);
                    }
                    SelectFirstIndex();
                    CheckOrderComplete();
                    await Alert("Alert", "The product has been canceled successfully!", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                // Closing the popup and the email depend only on the answer, so they run after a
                // confirmed cancel even when the update threw.
                if (blnAnswer)
                {
                    PopupClose();
                    // The email is sent only when the no-product back-order setting is on, using
                    // ContactWhenAvailable and the current time.
                    if (m_blnDefaultOrdersBackOrderNoProduct)
                    {
                        await EmailNoProduct(BackOrderOption.ContactWhenAvailable, lngOrderID, lngProductID, DateTime.Now);
                    }
                }
                ScreenFinished();
            }
        });

        public Command PrintCustomerLabelCommand { get; }

        public Command PrintPickingSlipCommand { get; }

        public Command RemoveSerialCommand { get; }

        public Command RemovePalletCommand { get; }

        public Command NonTraceableByQtyCommand { get; }
        /// <summary>
        /// Processes a non-traceable pick for the selected line using a barcode built from its
        /// product code alone. The command disables itself through its CanExecute flag and
        /// re-enables in finally, so repeated taps cannot overlap. The per-transaction setting
        /// chooses which processing path runs.
        /// </summary>
        private async void NonTraceableByQty()
        {
            try
            {
                m_blnNonTraceableByQtyCommandCanExecute = false;
                NonTraceableByQtyCommand.ChangeCanExecute();
                // The parsed barcode is stored in CurrentBarcode, and that is what the processing
                // methods receive.
                CurrentBarcode = BarcodeHelper.ParseBarcode(OrderDetailList[ItemIndex].ProductCode, "", true);
                if (AppSettings.Instance.NonTraceablePerTransaction)
                {
                    await ProcessNonTraceablePerTransaction(CurrentBarcode);
                }
                else
                {
                    await ProcessNonTraceable(CurrentBarcode, true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                m_blnNonTraceableByQtyCommandCanExecute = true;
                NonTraceableByQtyCommand.ChangeCanExecute();
            }
        }

        public Command NonTraceableCommand { get; }
        /// <summary>
        /// Works like NonTraceableByQty, but reuses whatever CurrentBarcode already holds instead
        /// of building one from the selected row.
        /// </summary>
        private async void NonTraceableQty()
        {
            try
            {
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();
                if (AppSettings.Instance.NonTraceablePerTransaction)
                {
                    await ProcessNonTraceablePerTransaction(CurrentBarcode);
                }
                else
                {
                    await ProcessNonTraceable(CurrentBarcode, true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }

        public Command EnterSerialNoCommand { get; }
        /// <summary>
        /// Handles a typed serial or pallet number. A serial is looked up as a transaction, with an
        /// optional fallback to an external-serial search and a user choice, turned into a barcode
        /// entity and passed to FixBarcodeAsync as if it had been scanned. A pallet number goes to
        /// ProcessPallet. The input is cleared and the popup closed only on success.
        /// </summary>
        private async void EnterSerialNo()
        {
            await ScreenLoading();
            m_blnEnterSerialNoCommandCanExecute = false;
            EnterSerialNoCommand.ChangeCanExecute();
            try
            {
                ProductBarcodeEntity objProductBarcode = null;
                if (IsPalletNo == false)
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        try
                        {
                            // A negative result from ConvertToLong is treated as invalid input.
                            long lngSerial = Converters.ConvertToLong(SerialNo);
                            if (lngSerial < 0)
                            {
                                throw new AlertException("Serial No is invalid!");
                            }
                            Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, lngSerial);
                            // With external search off, an unknown ID is an error; with it on, the
                            // typed text is searched as an external serial instead.
                            if (AppSettings.Instance.OrderPickingAllowSearchingExternalSerial == false)
                            {
                                if (objTransaction == null)
                                {
                                    throw new AlertException("Serial No (" + SerialNo + ") not found!");
                                }
                            }
                            else
                            {
                                if (objTransaction == null)
                                {
                                    List<Transaction> lstExternals = DBSQLTransaction.GetTransactionsByID(scConnection, SerialNo, AppSettings.Instance.PickSoldTransactions);

                                    // Newest first, so the most recent carton is at the top of the
                                    // choice list.
                                    lstExternals = lstExternals.OrderByDescending(t => t.TransactionDateTime).ToList();

                                    if (lstExternals.Count < 1)
                                    {
                                        throw new AlertException("Serial No (" + SerialNo + ") not found!");
                                    }

                                    // Each option has "ID: " and the transaction ID on its first
                                    // line, and the user's choice is matched back to a transaction
                                    // through that line.
                                    List<string> strOption = lstExternals.Select(t => $"ID: {t.TransactionID}\nCode: {t.ProductCode}\nWeight: {t.TransactionNetWeight}\nDate: {t.TransactionDateTime}\nExternal: {t.ExternalSerial}\n").ToList();

                                    string strSerial = await Options($"Please select from a list ({lstExternals.Count}) of cartons that match: ({SerialNo}).", strOption, "Cancel");

                                    // Returning here still disposes the connection and runs the
                                    // outer finally, which re-enables the command and ends the
                                    // loading state; SerialNo keeps its text.
                                    if (strSerial == "Cancel")
                                    {
                                        return;
                                    }

                                    // For example, a choice beginning "ID: 42" then a line break
                                    // gives "42", which is compared with each TransactionID as a
                                    // string.
                                    string strTransactionID = strSerial.Split('\n')[0].Replace("ID: ", "");
                                    objTransaction = lstExternals.FirstOrDefault(t => t.TransactionID.ToString() == strTransactionID);
                                }

                            }
                            // If nothing matched, objProductBarcode stays null and the "Failed to
                            // process serial no" alert below is raised.
                            if (objTransaction != null)
                            {

                                // The product comes from App.Database rather than the SQL
                                // connection.
                                Product objProduct = App.Database.GetProduct(objTransaction.ProductCode, true);
                                if (objProduct == null)
                                {
                                    throw new AlertException("Product Code (" + objTransaction.ProductCode + ") not found!");
                                }
                                // Combines product fields with transaction fields; FullBarcode
                                // merges the product EAN, the net weight and the transaction ID.
                                objProductBarcode = new ProductBarcodeEntity()
                                {
                                    ProductCode = objProduct.ProductCode,
                                    ProductEANBarcode = objProduct.ProductEANBarcode,
                                    ProductDescription = objProduct.ProductDescription,
                                    FullBarcode = Converters.MergetoEANBarcode(objProduct.ProductEANBarcode, objTransaction.TransactionNetWeight, objTransaction.TransactionID.ToString()),
                                    UseBy = objTransaction.TransactionExpiryDate,
                                    ProductQty = objTransaction.TransactionPieces,
                                    ProductWeight = objTransaction.TransactionNetWeight,
                                    ProductSerialNo = SerialNo,
                                    PackedDate = objTransaction.TransactionDateTime,
                                    ProductionDate = objTransaction.TransactionDateTime,
                                    IsPallet = false,
                                    ProductFixedWeight = objProduct.ProductFixWeight,
                                    ProductMinWeight = objProduct.ProductMinWeight,
                                    ProductTraceble = objProduct.ProductTraceble
                                };
                            }
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                    if (objProductBarcode != null)
                    {
                        CurrentBarcode = objProductBarcode;
                        await FixBarcodeAsync(CurrentBarcode);
                        SerialNo = "";
                        PopupClose();
                    }
                    else
                    {
                        throw new AlertException("Failed to process serial no!");
                    }
                }
                else
                {
                    // Pallet numbers are parsed as an integer, and a negative result is treated as
                    // invalid.
                    int intPallet = Converters.ConvertToInteger(SerialNo);
                    if (intPallet < 0)
                    {
                        throw new AlertException("Pallet No is invalid!");
                    }
                    // Only PalletNo and IsPallet are set; the other fields are left at their
                    // defaults.
                    objProductBarcode = new ProductBarcodeEntity()
                    {
                        PalletNo = intPallet,
                        IsPallet = true
                    };
                    await ProcessPallet(objProductBarcode);
                    SerialNo = "";
                    PopupClose();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to enter a serial no!");
            }
            finally
            {
                m_blnEnterSerialNoCommandCanExecute = true;
                EnterSerialNoCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        public Command<string> SearchSerialCommand { get; }
        /// <summary>
        /// Filters the serial picker by case-insensitive substring, so "ab" matches "xAB1". The
        /// first match becomes SerialNo, or SerialNo is blank when nothing matches.
        /// </summary>
        private async void SearchSerial(string strText)
        {
            await ScreenLoading();
            try
            {
                FilteredSerialList = SerialList.Where(s => s.Value.ToUpper().Contains(strText.ToUpper())).ToList();
                if (FilteredSerialList.Count > 0)
                {
                    SerialNo = FilteredSerialList[0].Value;
                }
                else
                {
                    SerialNo = "";
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to filter serial numbers!");
                ScreenFinished();
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command TraceableCommand { get; }
        /// <summary>
        /// Looks up the serial as a transaction ID string, builds a barcode entity the same way
        /// EnterSerialNo does and processes it, then reloads the serial picker for that product.
        /// Unlike EnterSerialNo, there is no external-serial fallback and no pallet branch, so an
        /// unknown serial raises an alert.
        /// </summary>
        private async void Traceable()
        {
            await ScreenLoading();
            m_blnTraceableCommandCanExecute = false;
            TraceableCommand.ChangeCanExecute();
            try
            {
                ProductBarcodeEntity objProductBarcode;
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        // Blank or whitespace input is rejected before any lookup.
                        if (string.IsNullOrWhiteSpace(SerialNo))
                        {
                            throw new AlertException("Serial No is invalid!");
                        }
                        Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, SerialNo);
                        if (objTransaction == null)
                        {
                            throw new AlertException("Serial No (" + SerialNo + ") not found!");
                        }
                        Product objProduct = App.Database.GetProduct(objTransaction.ProductCode, true);
                        if (objProduct == null)
                        {
                            throw new AlertException("Product Code (" + objTransaction.ProductCode + ") not found!");
                        }
                        objProductBarcode = new ProductBarcodeEntity()
                        {
                            ProductCode = objProduct.ProductCode,
                            ProductEANBarcode = objProduct.ProductEANBarcode,
                            ProductDescription = objProduct.ProductDescription,
                            FullBarcode = Converters.MergetoEANBarcode(objProduct.ProductEANBarcode, objTransaction.TransactionNetWeight, objTransaction.TransactionID.ToString()),
                            UseBy = objTransaction.TransactionExpiryDate,
                            ProductQty = objTransaction.TransactionPieces,
                            ProductWeight = objTransaction.TransactionNetWeight,
                            ProductSerialNo = SerialNo,
                            PackedDate = objTransaction.TransactionDateTime,
                            ProductionDate = objTransaction.TransactionDateTime,
                            IsPallet = false,
                            ProductFixedWeight = objProduct.ProductFixWeight,
                            ProductMinWeight = objProduct.ProductMinWeight,
                            ProductTraceble = objProduct.ProductTraceble
                        };
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
                if (objProductBarcode != null)
                {
                    CurrentBarcode = objProductBarcode;
                    await FixBarcodeAsync(CurrentBarcode);
                    // The picker is refreshed after FixBarcodeAsync, so the next entry offers
                    // serials for the product just processed, with its first entry preselected.
                    SerialList = DBSQLTransaction.GetExternalSerialPickerList(objProductBarcode.ProductCode);
                    FilteredSerialList = SerialList;
                    if (FilteredSerialList.Count > 0)
                    {
                        SerialNo = FilteredSerialList[0].Value;
                    }
                    else
                    {
                        SerialNo = "";
                    }
                }
                else
                {
                    throw new AlertException("Failed to process serial no!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to enter a serial no!");
            }
            finally
            {
                m_blnTraceableCommandCanExecute = true;
                TraceableCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        public Command OrderCompleteCommand { get; }

    }
}
