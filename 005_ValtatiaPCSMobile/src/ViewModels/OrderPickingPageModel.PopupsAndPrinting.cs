/*
 * Drives the order picking page's popups, the checks on an order line before it is picked,
 * barcode-to-customer price comparison, turning a scanned barcode into a stored transaction, item
 * notes and label printing. PopupShow and CartonCountShow share PopupTitle, PopupHeight and the
 * IsPopup flags, and PopupShow always clears every content flag before setting one.
 * FixBarcodeAsync validates the barcode, finds or creates its transaction, fills in missing dates
 * and passes everything to ProcessProductAsync while both database connections are open. It also
 * sets ItemIndex, which AddItemNote later reads. The print methods queue jobs through
 * DBSQLMobileLabelPrinter.PrintLabel, mostly using the shared PrintQty text, which
 * PrintCustomerLabel resets to "1" when it finishes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        #region PopUp Methods

        /// <summary>
        /// Shows one popup chosen by id. Every content flag is cleared first, so only the panel for
        /// the chosen id stays visible. A PopupHeight of -1 is paired with IsFullScreen for the
        /// full-screen panels (1, 2, 3 and 16), and the other ids set a fixed height. For example,
        /// PopupShow(5) gives height 200 and the title "Enter Product Weight
        /// (&lt;ProductCode&gt;)". An id with no matching case still opens the popup container, but
        /// with no content flag set.
        /// </summary>
        public void PopupShow(int id)
        {
            // Cleared on every open, so text typed into a previous note popup is not carried into
            // the next one.
            NewItemNote = "";
            IsPopupAttachments = false;
            IsPopupCartonCounts = false;
            IsPopupNoProducts = false;
            IsPopupUpdate = false;
            IsPopupCalender = false;
            IsPopupProductWeight = false;
            IsPopupAddItemNote = false;
            IsPopupSelectBatch = false;
            IsPopupPrintCustomer = false;
            IsPopupTraceable = false;
            IsRemoving = false;
            IsRemovingPallets = false;
            IsPopupProductQtyWeight = false;
            IsPopupGenericError = false;
            IsPopupSerial = false;
            IsPopupAddContainer = false;
            IsFullScreen = false;
            switch (id)
            {
                case 1:
                    PopupHeight = -1;
                    IsFullScreen = true;
                    // CartonCountModeIndex must be a valid index into CartonCountMode.
                    // CartonCountShow also sets the title and IsPopup itself.
                    CartonCountShow(CartonCountMode[CartonCountModeIndex]);
                    IsPopupCartonCounts = true;
                    break;
                case 2:
                    PopupHeight = -1;
                    IsFullScreen = true;
                    PopupTitle = $"No Product ({ProductCode})";
                    IsPopupNoProducts = true;
                    break;
                case 3:
                    PopupHeight = -1;
                    IsFullScreen = true;
                    PopupTitle = ProductCode;
                    IsPopupUpdate = true;
                    break;
                case 4:
                    PopupHeight = 170;
                    PopupTitle = "Select Delivery Date";
                    IsPopupCalender = true;
                    break;
                case 5:
                    PopupHeight = 200;
                    PopupTitle = $"Enter Product Weight ({ProductCode})";
                    IsPopupProductWeight = true;
                    break;
                case 6:
                    PopupHeight = 200;
                    PopupTitle = $"Item Note ({ProductCode})";
                    IsPopupAddItemNote = true;
                    break;
                case 7:
                    PopupHeight = 350;
                    PopupTitle = "Enter Print Qty";
                    IsPopupPrintCustomer = true;
                    break;
                case 8:
                    PopupHeight = 250;
                    PopupTitle = "Remove Serials";
                    IsRemoving = true;
                    break;
                case 9:
                    PopupHeight = 250;
                    PopupTitle = "Remove Pallets";
                    IsRemovingPallets = true;
                    break;
                case 10: // INP Dlg_NonTraceableProduct
                    // The height depends on the OrderPickingNonTraceableOnlyQty setting: 200 when
                    // that setting is on, otherwise 250.
                    if (AppSettings.Instance.OrderPickingNonTraceableOnlyQty)
                    {
                        PopupHeight = 200;
                    }
                    else
                    {
                        PopupHeight = 250;
                    }

                    // The product code appears in the title only while a barcode is current;
                    // otherwise a generic title is used.
                    if (CurrentBarcode != null)
                    {
                        PopupTitle = $"Non-Traceable ({ProductCode}) Product";
                    }
                    else
                    {
                        PopupTitle = "Non-Traceable Product";
                    }
                    IsPopupProductQtyWeight = true;
                    break;
                case 11: // INP dlg_NotTraceableSerial
                    PopupHeight = 250;
                    PopupTitle = "Enter Serial No";
                    IsPopupSerial = true;
                    break;
                case 12: // INP Dlg_Traceable
                    PopupHeight = 250;
                    if (CurrentBarcode != null)
                    {
                        PopupTitle = $"Traceable ({ProductCode}) Product";
                    }
                    else
                    {
                        PopupTitle = "Traceable Product";
                    }
                    IsPopupTraceable = true;
                    break;
                case 13: // INP Dlg_SelectBatch
                    PopupHeight = 400;
                    PopupTitle = "Select Batch";
                    IsPopupSelectBatch = true;

                    break;
                case 14:
                    PopupHeight = 400;
                    PopupTitle = "Attachments";
                    IsPopupAttachments = true;

                    break;
                case 15:
                    PopupHeight = 250;
                    PopupTitle = "Barcode Error";
                    // The message text is set before the flag, so the panel shows the rescan
                    // prompt as soon as it becomes visible.
                    GenericErrorMessageText = "Please rescan 2D barcode";
                    IsPopupGenericError = true;

                    break;
                case 16:
                    PopupHeight = -1;
                    IsFullScreen = true;
                    PopupTitle = "Add Container";
                    IsPopupAddContainer = true;
                    break;
            }

            // Set after the switch, so the container opens for every id, including ids with no
            // matching case.
            IsPopup = true;

            // Takes focus away from the page's selected input while the popup is in front of it.
            if (SelectedEntry != null)
            {
                SelectedEntry.Unfocus();
            }
        }

        /// <summary>
        /// Only hides the container and leaves the content flags as they are. The next PopupShow
        /// resets them.
        /// </summary>
        public void PopupClose()
        {
            IsPopup = false;
            if (SelectedEntry != null)
            {
                SelectedEntry.Unfocus();
            }
        }

        /// <summary>
        /// Clears the typed count and turns the mode into a title, for example "FROZEN" gives
        /// "FROZEN COUNT". An unknown mode keeps the current PopupTitle. It sets IsPopup itself, so
        /// calling it directly also opens the popup.
        /// </summary>
        public void CartonCountShow(string id)
        {
            Count = "";
            switch (id)
            {
                case "FRESH":
                    PopupTitle = "FRESH COUNT";
                    break;
                case "FROZEN":
                    PopupTitle = "FROZEN COUNT";
                    break;
                case "HOOK":
                    PopupTitle = "HOOK COUNT";
                    break;
                case "CARTON":
                    PopupTitle = "CARTON COUNT";
                    break;
            }
            IsPopup = true;
        }

        #endregion

        #region SQL Methods...

        /// <summary>
        /// Check and throw the exception if the product within the order has been picked.
        /// </summary>
        public void PromptLocked(int intIndex)
        {
            // The checks run in a fixed order: empty list, index range, exported order, line lock,
            // then picked by another machine. The first failing check throws an AlertException,
            // and the method returns normally only when every check passes.
            if (OrderDetailList.Count == 0)
            {
                throw new AlertException("No Products available in the order!");
            }
            if (intIndex < 0 || intIndex >= OrderDetailList.Count)
            {
                throw new AlertException("Index not found in order!");
            }
            // ProductCode and ProductTraceable are set before the lock checks. They therefore
            // point at this line even when a later check throws.
            ProductCode = OrderDetailList[intIndex].ProductCode;
            ProductTraceable = OrderDetailList[intIndex].ProductTraceable;
            if (SelectedOrder.IsExported(MyDeclaration.SQLSMSConnectionString))
            {
                throw new AlertException("The current order has been exported and is locked. Please see office staff for any changes.");
            }
            // A non-empty result means the line is locked, and the returned text is appended to
            // the alert.
            var strErrorMessage = DBSQLSMSOrderDetail.CheckOrderLocks(MyDeclaration.SQLSMSConnectionString, OrderDetailList[intIndex].OrderID, OrderDetailList[intIndex].ProductID);
            if (!string.IsNullOrWhiteSpace(strErrorMessage))
            {
                throw new AlertException($"The Order Line ({OrderDetailList[intIndex].ProductCode}) has been locked.\n{strErrorMessage}");
            }
            // A non-empty result is taken as the name of the last machine that picked the line; an
            // empty result means the line is free.
            strErrorMessage = DBSQLSMSOrderDetail.IsPickedBy(MyDeclaration.SQLSMSConnectionString, OrderDetailList[intIndex]);

            if (!string.IsNullOrWhiteSpace(strErrorMessage))
            {
                throw new AlertException($"The Order Line ({OrderDetailList[intIndex].ProductCode}) has been picked by another machine.\n Last Machine: {strErrorMessage}");
            }
        }

        /// <summary>
        /// Marks the line as picked only when m_blnIsNoSO is false and m_blnShowPickedItems is
        /// true. There is no range check, so callers must pass a valid index, as FixBarcodeAsync
        /// does after testing for -1.
        /// </summary>
        public void PromptPicked(int intIndex)
        {
            if (!m_blnIsNoSO)
            {
                if (m_blnShowPickedItems)
                {
                    OrderDetailList[intIndex].IsPicked();
                }
            }
        }


        /// <summary>
        /// Works out a barcode price and compares it with the customer's price. It returns true
        /// when no positive price is found or when the prices agree. When they differ, it returns
        /// false unless the user chooses Yes in the prompt; with blnPromptYesNo false it only shows
        /// an alert and returns false.
        /// </summary>
        public async Task<bool> PromptCustomerPriceCheck(ProductBarcodeEntity pbeBarcode, int intBarcodeLength, bool blnPromptYesNo = true)
        {
            string strProductCode = pbeBarcode.ProductCode;
            decimal decBarcodePrice = 0;
            decimal decCompanyPrice = 0;
            decimal decProductPrice = 0;


            // Barcodes longer than 15 characters take the price from the stored transaction found
            // by serial number. Shorter ones use the price carried in the barcode itself. For
            // example, a 20-character barcode with a serial number reads the stored price, and a
            // 13-character one uses BarcodePrice.
            if (intBarcodeLength > 15)
            {
                // Price Check
                if (pbeBarcode.HasSerialNo)
                {
                    using (SqlConnection scConnectionPCS =
                        new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnectionPCS.OpenAsync();
                        DataRow drTransaction = await DBSQLTransaction.GetTransactionDataRowAsync(scConnectionPCS, pbeBarcode.SerialNo);
                        if (drTransaction != null)
                        {
                            // If the parse fails, TryParse leaves decBarcodePrice at 0, which
                            // skips the comparison below.
                            decimal.TryParse(drTransaction["fldTransactionPrice"].ToString(), out decBarcodePrice);
                        }
                        scConnectionPCS.Close();
                    }
                }
            }
            else
            {
                // A null or non-positive BarcodePrice leaves the price at 0, so no check is made.
                if (pbeBarcode.BarcodePrice != null)
                {
                    if (pbeBarcode.BarcodePrice.Value > 0)
                    {
                        decBarcodePrice = pbeBarcode.BarcodePrice.Value;

                        decCompanyPrice = 0;
                        decProductPrice = 0;
                        // A product price is only passed when the barcode carries one. In the
                        // long-barcode path it stays 0.
                        if (pbeBarcode.ProductPrice != null)
                        {
                            decProductPrice = pbeBarcode.ProductPrice.Value;
                        }
                    }
                }
            }

            // Only a positive barcode price triggers the comparison.
            if (decBarcodePrice > 0)
            {
                // decCompanyPrice is passed by ref. The messages below show whatever value
                // ComparePrice left in it.
                if (!CompanyPrice.ComparePrice(MyDeclaration.SQLConnectionString, SelectedOrder.CompanyID, strProductCode, decBarcodePrice, decProductPrice, ref decCompanyPrice))
                {
                    if (blnPromptYesNo)
                    {
                        // The "$0.00" format shows two decimals, so a barcode price of 12.5
                        // appears as "$12.50".
                        if (
                            !await YesNoMessage($"Customer ({SelectedOrder.CompanyName}) Price Check",
                        $"Barcode price ({decBarcodePrice:$0.00}) is not the same as the customer price ({decCompanyPrice:$0.00}). Do you wish to continue?", "Yes",
                                "No"))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        await Alert($"Customer ({SelectedOrder.CompanyName}) Price Check",
                            $"Barcode price ({decBarcodePrice:$0.00}) is not the same as the customer price ({decCompanyPrice:$0.00})!");
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Safe to call with null; only an existing entry is unfocused.
        /// </summary>
        public void CloseEntry(Entry objEntry)
        {
            objEntry?.Unfocus();
        }

        #endregion

        /// <summary>
        /// Calls Deselect on every line in OrderDetailList.
        /// </summary>
        public void UnselectAll()
        {
            foreach (SMSOrderDetail smsOrderDetail in OrderDetailList)
            {
                smsOrderDetail.Deselect();
            }
        }
        /// <summary>
        /// Resolves a scanned barcode into a stored transaction and hands it to
        /// ProcessProductAsync. The steps run in order: fill in serial defaults, validate the EAN,
        /// product code and local product, settle the weight, work out a transaction date and
        /// locate the order line. It then finds or creates the transaction, rejects deleted, sold
        /// or already picked serials, and completes the dates. A ProductWeightException offers the
        /// weight popup, and every other failure goes to ManageExceptions.
        /// </summary>
        public async Task FixBarcodeAsync(ProductBarcodeEntity barcode)
        {
            try
            {
                await ScreenLoading("Please wait");
                // The local product is looked up before validation, but a missing product is only
                // reported after the EAN and product code checks. An empty EAN therefore gives the
                // EAN message first.
                var objProduct = App.Database.GetProduct(barcode.ProductEANBarcode,true);

                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))

                {
                    scConnectionSMS.Open();
                    using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        scConnectionPCS.Open();

                        // Missing serial fields fall back in a chain: the serial number to the
                        // full barcode, then the external serial to the serial number.
                        if (barcode.ProductSerialNo == null)
                        {
                            barcode.ProductSerialNo = barcode.FullBarcode;
                        }

                        if (barcode.ProductExternalSerialNo == null)
                        {
                            barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                        }

                        if (string.IsNullOrWhiteSpace(barcode.ProductEANBarcode))
                        {
                            throw new AlertException(
                                "The barcode does not contain a valid Product EAN!");
                        }

                        if (string.IsNullOrWhiteSpace(barcode.ProductCode))
                        {
                            // A barcode without a product code raises ProductNotFoundException
                            // rather than AlertException, with a message offering to associate the
                            // barcode with a product.
                            throw new ProductNotFoundException($"Product ({barcode.FullBarcode}) could not be found on your system, would you like to associate the barcode to a product?");
                        }

                        if (objProduct == null)
                        {
                            throw new AlertException(
                                "The Product could not be found, Please download data if needed.");
                        }

                        // A null or false ProductWeightBase both count as not weight-based.
                        bool blnProductWeightBase = false;
                        if (barcode.ProductWeightBase != null)
                        {
                            if (barcode.ProductWeightBase.Value)
                            {
                                blnProductWeightBase = barcode.ProductWeightBase.Value;
                            }
                        }

                        // A weight-based item is always one unit. A non-positive weight falls back
                        // to the product's fixed weight when that is above 0; otherwise a
                        // ProductWeightException sends the user to the weight popup in the catch
                        // below.
                        if (blnProductWeightBase)
                        {
                            barcode.ProductQty = 1;
                            if (barcode.ProductWeight <= 0)
                            {
                                if (objProduct.ProductFixWeight != null &&
                                    objProduct.ProductFixWeight.GetValueOrDefault() > 0)
                                {
                                    barcode.ProductWeight = objProduct.ProductFixWeight.Value;
                                }
                                else
                                {
                                    throw new
                                        ProductWeightException("There is no valid weight, please enter a weight.");
                                }
                            }
                        }

                        // The transaction date takes the year, month and day from the packed date,
                        // or else from the production date, combined with the current hour, minute
                        // and second. With neither date it is simply now.
                        var dteTransactionDate = DateTime.Now;
                        var dteTime = DateTime.Now;
                        if (barcode.PackedDate != null)
                        {
                            dteTransactionDate = new DateTime(barcode.PackedDate.Value.Year,
                                barcode.PackedDate.Value.Month, barcode.PackedDate.Value.Day,
                                dteTime.Hour, dteTime.Minute, dteTime.Second);
                        }
                        else
                        {
                            if (barcode.ProductionDate != null)
                            {
                                dteTransactionDate =  new DateTime(barcode.ProductionDate.Value.Year,
                                   barcode.ProductionDate.Value.Month,
                                   barcode.ProductionDate.Value.Day, dteTime.Hour, dteTime.Minute,
                                    dteTime.Second);
                            }
                        }

                        // Called before FindProduct, using the quantity and weight as adjusted
                        // above.
                        await CheckOrderDetailNoSO(scConnectionSMS, barcode.ProductCode, blnProductWeightBase,
                            barcode.ProductQty, barcode.ProductWeight, barcode.Pieces);

                        // ItemIndex is shared state: PromptPicked here and AddItemNote later both
                        // index OrderDetailList with it.
                        ItemIndex = FindProduct(barcode.ProductCode);

                        if (ItemIndex == -1)
                        {
                            throw new AlertException(
                                $"The Product ({barcode.ProductCode}) could not be found in the Order!");
                        }


                        //  Prompt picked
                        PromptPicked(ItemIndex);

                        // The default batch is read once and used by whichever insert path runs
                        // below.
                        var lngDefaultBatch = 0L;
                        lngDefaultBatch = DBSQLBatch.CheckForDefaultBatch(scConnectionPCS);

                        // A blank serial is only accepted when OrderPickingCreateNewTransactions
                        // is on. A new transaction is then inserted, its returned value becomes
                        // the serial, and a log entry and an additional row are written for it.
                        if (string.IsNullOrWhiteSpace(barcode.ProductSerialNo))
                        {
                            if (!AppSettings.Instance.OrderPickingCreateNewTransactions)
                            {
                                throw new AlertException("Barcode is absent a serial no!");
                            }
                            barcode.ProductSerialNo = DBSQLTransaction.InsertNewTransaction(scConnectionPCS, barcode.ProductCode,
                                barcode.ProductWeight, lngDefaultBatch, "", dteTransactionDate );
                            await DBSQLLog.LogTransactionAsync(scConnectionPCS, barcode.ProductSerialNo, "Order Picking", $"No Serial No in barcode {barcode.FullBarcode}.");
                            await DBSQLTransactionAdditional.InsertNew(scConnectionPCS, barcode.ProductSerialNo);

                        }

                        Converters.ConvertToLong(barcode.ProductSerialNo);   // Check Serial is numeric

                        // If no transaction is found and creation is allowed, one is inserted from
                        // the barcode and then read back. The read-back supplies the TransactionID
                        // used for the additional row and the serial. An insert count below 1, or
                        // a null read-back, throws.
                        var objTransaction =
                            await DBSQLTransaction.FindTransactionObjectAsync(scConnectionPCS, barcode);
                        if (objTransaction == null)
                        {
                            if (!AppSettings.Instance.OrderPickingCreateNewTransactions)
                            {
                                throw new AlertException(
                                    $"Serial No ({barcode.ProductSerialNo}) cannot be found!");
                            }

                            if (await DBSQLTransaction.InsertTransactionAsync(scConnectionPCS, barcode, lngDefaultBatch) <
                                1)
                            {
                                throw new AlertException("Unable to insert Transaction row!");
                            }
                            await DBSQLLog.LogTransactionAsync(scConnectionPCS, barcode.ProductSerialNo,
                                "Order Picking", $"Could not find barcode {barcode.FullBarcode}.");

                            objTransaction =
                                await DBSQLTransaction.FindTransactionObjectAsync(scConnectionPCS, barcode);
                            
                            if (objTransaction == null)
                            {
                                throw new AlertException("Transaction returns a null!");
                            }

                            await DBSQLTransactionAdditional.InsertNew(scConnectionPCS, objTransaction.TransactionID);

                        }

                        // From here on, the stored transaction's values win over the barcode's.
                        // For example, a barcode weight of 2.00 with a stored net weight of 1.95
                        // continues as 1.95, and pieces are copied only for pieces-dependent
                        // barcodes.
                        barcode.ProductWeight = objTransaction.TransactionNetWeight;

                        if (barcode.PiecesDependant)
                        {
                            barcode.ProductQty = objTransaction.TransactionPieces;
                        }

                        // The serial becomes the stored TransactionID, so the duplicate check and
                        // ProcessProductAsync use the database id.
                        barcode.ProductSerialNo = objTransaction.TransactionID.ToString();
                        Converters.ConvertToLong(barcode.ProductSerialNo); // Check Serial is numeric

                        if (barcode.ProductExternalSerialNo == null)
                        {
                            barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                        }

                        // The note and customer name are passed to ProcessProductAsync along with
                        // the barcode.
                        var strTansactionNote =
                            "Order No: " + SelectedOrder.OrderID + " / Customer: " + SelectedOrder.CompanyName;
                        string strTransactionCustomer = SelectedOrder.CompanyName;

                        // The comparison is done in upper case, so a state of "Delete" in any
                        // letter case is rejected.
                        if (objTransaction.TransactionStateDescription.ToUpper() == "DELETE")
                        {
                            throw new
                                AlertException($"The transaction ({barcode.ProductSerialNo}) state has been set as Deleted!");
                        }

                        // A sold transaction can only be picked when PickSoldTransactions is on
                        // and the user answers Yes. Otherwise the method returns without
                        // processing, and the using blocks still dispose both connections.
                        if (objTransaction.TransactionSold)
                        {
                            string strSoldMessage =
                                $"The transaction({barcode.ProductSerialNo}) has already been sold";
                            if (!string.IsNullOrWhiteSpace(objTransaction.TransactionCustomer))
                            {
                                strSoldMessage += $" to ({objTransaction.TransactionCustomer})";
                            }
                            if (AppSettings.Instance.PickSoldTransactions)
                            {
                                strSoldMessage += ", Do you wish to continue?";

                                if (!await YesNoError("Transaction Sold",
                                    strSoldMessage, "Yes", "No"))
                                {
                                    return;
                                }
                            }
                            else
                            {
                                await Error("Alert",
                                    strSoldMessage, "Ok");
                                return;
                            }
                        }

                        // A serial that CheckExistsInNote finds under the "SERIAL NO" key in this
                        // line's note is treated as already picked.
                        if (CheckExistsInNote("SERIAL NO", OrderDetailList[ItemIndex].OrderItemNote,
                            barcode.ProductSerialNo))
                        {
                            throw new
                                AlertException($"The Serial Number ({barcode.ProductSerialNo}) has already been picked!");
                        }

                        // The production date falls back to the packed date, and the transaction's
                        // expiry offset in days links it to the use-by date. For example, with a
                        // production date and no use-by, an offset of 10 gives a use-by 10 days
                        // later. With only a use-by, the production date is 10 days earlier. With
                        // neither, both dates come from the transaction.
                        var dteProductionDate = barcode.ProductionDate ?? barcode.PackedDate;
                        var dteUseBy = barcode.UseBy;

                        if (dteProductionDate != null && dteUseBy != null)
                        {
                            barcode.ProductionDate = dteProductionDate;
                        }
                        else if (dteProductionDate != null && dteUseBy == null)
                        {
                            barcode.ProductionDate = dteProductionDate;
                            barcode.UseBy = dteProductionDate.Value.AddDays(objTransaction.TransactionExpiryOffset);
                        }
                        else if (dteProductionDate == null && dteUseBy != null)
                        {
                            barcode.UseBy = dteUseBy;
                            barcode.ProductionDate =
                                dteUseBy.Value.AddDays(-objTransaction.TransactionExpiryOffset);
                        }
                        else
                        {
                            barcode.UseBy = objTransaction.TransactionExpiryDate;
                            barcode.ProductionDate = objTransaction.TransactionDateTime;
                        }

                        dteProductionDate = null;
                        dteUseBy = null;

                        // Both connections are still open here. ProcessProductAsync receives them
                        // together with the transaction note and customer name.
                        await ProcessProductAsync(scConnectionSMS, scConnectionPCS, barcode, objProduct,
                            strTansactionNote, strTransactionCustomer);
                        scConnectionPCS.Close();
                    }


                    scConnectionSMS.Close();
                }
            }
            catch (ProductWeightException errorException)
            {
                // Answering Yes opens popup 5 so the weight can be typed in by hand. Answering No
                // ends the attempt.
                if (await Error("Error", errorException.Message, "Yes", "No"))
                {
                    PopupShow(5);
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }

        }
        /// <summary>
        /// Prepends NewItemNote to the note of the line at ItemIndex and saves it. For example, an
        /// existing note "A" with a new note "B" becomes "B, A". A blank note or a negative
        /// ItemIndex is rejected. NewItemNote is cleared in every case through finally.
        /// </summary>
        public async void AddItemNote()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (string.IsNullOrWhiteSpace(NewItemNote))
                {
                    throw new AlertException("Item Note is invalid!");
                }

                if (ItemIndex < 0)
                {
                    throw new AlertException(
                        "The Order Item Index cannot be found!");
                }

                // Working on a clone leaves the list entry untouched if the database update fails.
                var tempOrderDetail = OrderDetailList[ItemIndex].Clone();
                var orderItemNote = tempOrderDetail.OrderItemNote;

                if (orderItemNote.Length == 0)
                {
                    orderItemNote = NewItemNote;
                }
                else
                {
                    orderItemNote = NewItemNote + ", " + orderItemNote;
                }

                tempOrderDetail.OrderItemNote = orderItemNote;

                // A result below 1 is treated as the update not taking effect.
                if (DBSQLSMSOrderDetail.UpdateOrderDetail(MyDeclaration.SQLSMSConnectionString,
                        tempOrderDetail) < 1)
                {
                    throw new AlertException("Unable to add the item note!");
                }

                await Alert("Alert", $"Item note added to ({tempOrderDetail.ProductCode}).",
                    "Ok");
                // The clone is refreshed and locked before it replaces the list entry, so the list
                // only changes after a successful save.
                tempOrderDetail.Changed();
                tempOrderDetail.SetDescription();
                LockLineItem(tempOrderDetail);

                OrderDetailList[ItemIndex] = tempOrderDetail;

            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
                NewItemNote = "";
            }
            finally
            {
                ScreenFinished();
                NewItemNote = "";
            }
        }
        /// <summary>
        /// Queues a label on the mobile label printer, only when both mobile printing settings are
        /// on; otherwise it does nothing. A negative PrintQty becomes 1, and 0 is passed as it is.
        /// For example, "3" prints 3 labels and "-2" prints 1. A result below 1 counts as a failed
        /// print.
        /// </summary>
        private async void PrintLabel(string strID, string strLabelName)
        {

            try
            {

                var intLabelCount = Converters.ConvertToInteger(PrintQty);
                if (intLabelCount < 0)
                {
                    intLabelCount = 1;
                }

                // Check For Mobile Printing Availability
                if (AppSettings.Instance.MobilePrintingAvailable)
                {
                    // Check For Mobile Printer Availability
                    if (AppSettings.Instance.MobilePrinterAvailable)
                    {
                        if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                                AppSettings.Instance.MobileLabelPrinterID, strID, strLabelName, intLabelCount) < 1)
                        {
                            throw new AlertException("Label was not printed!");
                        }
                    }

                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured printing a label!");
            }

        }
        /// <summary>
        /// Same gating as PrintLabel, but it always sends one copy, to the report printer rather
        /// than the label printer.
        /// </summary>
        private async void PrintPickingSlipLabel(string strID, string strLabelName)
        {

            try
            {
                // Check For Mobile Printing Availability
                if (AppSettings.Instance.MobilePrintingAvailable)
                {
                    // Check For Mobile Printer Availability
                    if (AppSettings.Instance.MobilePrinterAvailable)
                    {
                        if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                                AppSettings.Instance.MobileReportPrinterID, strID, strLabelName, 1) < 1)
                        {
                            throw new AlertException("Label was not printed!");
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured printing a label!");
            }

        }
        /// <summary>
        /// Has no catch of its own, so its AlertException reaches the caller; PrintCustomerLabel
        /// catches it. Only a negative PrintLabel result counts as a failure here, so a result of 0
        /// still shows the success alert. The count follows the same PrintQty rule as PrintLabel.
        /// </summary>
        public async Task PrintCustomer()
        {

            var intPrintCount = Converters.ConvertToInteger(PrintQty);
            if (intPrintCount < 0)
            {
                intPrintCount = 1;
            }

            if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                    AppSettings.Instance.MobileLabelPrinterID, SelectedOrder.OrderID, m_strPickingOrderCustomerLabelPrintLabel,
                    intPrintCount) < 0)
            {
                throw new AlertException("SQL Error: Unable to insert mobile printer job for customer label!");
            }

            await Alert("Alert", "Customer label sent to the Printer!", "Ok");

        }
        /// <summary>
        /// Requires a selected transaction PC. A printer whose note matches the PC's name replaces
        /// the default label printer. The overload it calls is not awaited and handles its own
        /// errors.
        /// </summary>
        public async void PrintCustomerOnly()
        {

            try
            {
                if (SelectedTransactionPC == null)
                {
                    throw new AlertException("PC not selected!");
                }

                var selectedPrinterID = AppSettings.Instance.MobileLabelPrinterID;
                var printer =
                    DBSQLMobileLabelPrinter.GetMobilePrinterByNote(MyDeclaration.SQLConnectionString,
                        SelectedTransactionPC.fldTransactionPCName);
                if (printer != null)
                {
                    selectedPrinterID = printer.MobileLabelPrinterID;
                }

                PrintCustomer(selectedPrinterID, m_strPickingOrderCustomerLabelPrintLabel);

            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "Failed to print! Please try again.");
            }

        }
        /// <summary>
        /// Same as the parameterless PrintCustomer, but the printer and label come from the caller
        /// and errors are reported here instead of being thrown.
        /// </summary>
        public async void PrintCustomer(int intPrinterID, string strLabel)
        {
            try
            {
                var intPrintCount = Converters.ConvertToInteger(PrintQty);
                if (intPrintCount < 0)
                {
                    intPrintCount = 1;
                }

                if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                        intPrinterID, SelectedOrder.OrderID, strLabel,
                        intPrintCount) < 0)
                {
                    throw new AlertException("SQL Error: Unable to insert mobile printer job for customer label!");
                }

                await Alert("Alert", "Customer label sent to the Printer!", "Ok");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "Failed to print! Please try again.");
            }

        }
        /// <summary>
        /// Queues one copy of the second customer label, using the scan log group's GUID text as
        /// the job id.
        /// </summary>
        public async void PrintCustomerScanLogGroup(int intPrinterID, Guid gScanLogGroup)
        {
            try
            {
                if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                        intPrinterID, gScanLogGroup.ToString(), m_strPickingOrderCustomerLabel2PrintLabel, 1) < 0)
                {
                    throw new AlertException("SQL Error: Unable to insert mobile printer job for customer label!");
                }

                await Alert("Alert", "Customer label sent to the Printer!", "Ok");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "Failed to print! Please try again.");
            }
        }
        /// <summary>
        /// Needs both mobile printing settings. With m_blnSelectCustomerLabel set, it opens popup 7
        /// to ask for a quantity instead of printing. Otherwise it may prompt for a quantity first,
        /// where an entry of 0 or less cancels. The finally block resets PrintQty to "1" on every
        /// path, including right after popup 7 opens and after a cancel.
        /// </summary>
        public async void PrintCustomerLabel()
        {
            try
            {
                // Check For Mobile Printing and Printer Availability
                if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                {
                    if (m_blnSelectCustomerLabel)
                    {
                        PopupShow(7);
                    }
                    else
                    {
                        if (m_blnPromptPrintQty)
                        {
                            var intInput = await InputNumber("Print Customer Label", "Enter Print Qty here...", "",
                                "Ok", "Cancel");
                            if (intInput > 0)
                            {
                                PrintQty = intInput.ToString();
                            }
                            else
                            {
                                return;
                            }
                        }
                        await PrintCustomer();
                    }
                }
                else
                {
                    throw new AlertException("Printing unavailable!");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {

                PrintQty = "1";
            }
        }
        public async void PrintPickingSlip()
        {
            try
            {
                // Cancel or dismissing the sheet matches neither option, so nothing is printed,
                // but ScreenFinished still runs.
                var strSelectedOption = await CoreMethods.DisplayActionSheet("Print Picking Slip SHOW ALL or SHOW AVAILABLE?",
                    "Cancel", null, "SHOW ALL", "SHOW AVAILABLE");
                if (strSelectedOption == "SHOW ALL")
                {
                    await ScreenLoading("Printing Picking Slip");
                    // "SHOW ALL" sends just the order id. PrintPickingSlipLabel is not awaited,
                    // and the one-second delay keeps the loading screen up briefly after the
                    // request starts.
                    PrintPickingSlipLabel($"{SelectedOrder.OrderID}", "Pickingslip");
                    await Task.Delay(1000);
                }
                else if (strSelectedOption == "SHOW AVAILABLE")
                {
                    await ScreenLoading("Printing Picking Slip");
                    if (PreviousLocation == null)
                    {
                        throw new AlertException("Device location not set!");
                    }
                    // "SHOW AVAILABLE" joins the order id and the location description with a
                    // pipe. For example, order 1234 at "BAY 3" gives "1234|BAY 3". A null
                    // PreviousLocation is rejected before this line.
                    var strID = $"{SelectedOrder.OrderID}|{PreviousLocation.PalletLocationDescription}";
                    PrintPickingSlipLabel(strID, "Pickingslip_Available");
                    await Task.Delay(1000);
                }
                
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

    }

}
