/*
 * Helper methods for the order-picking page model. They read and edit serial and pallet numbers
 * kept as free text in order notes, lock orders or single lines in the SMS database, and create or
 * extend back orders for short picks. They also find scanned products among order lines and
 * substitutes, check picked amounts against the ordered amount, and reload the order lines. Note
 * parsing goes through ReturnSerialNumbers, which CheckExistsInNote and RemoveFromOrderNote reuse.
 * Most methods share OrderDetailList, ItemIndex and SelectedOrder, and branch on IsMultipleOrders.
 * RefreshOrderDetails opens the main connection, and SetOrderDetails opens the SMS connection and
 * replaces OrderDetailList and DeliveryDays.
 */
using Valtatia.Common;
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using static Syncfusion.XForms.ProgressBar.SfLinearProgressBar;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        #region METHODS

        /// <summary>
        /// Parses the numbers listed after a key such as "SERIAL NO" or "PALLET NO" in a note. It
        /// returns an empty list when neither "KEY:" nor "KEYS:" is present. Example: for "SERIAL
        /// NOS: 12, 34 PALLET NO: 5" with key "SERIAL NO", the text is cut before "PALLET NO",
        /// giving "SERIAL NOS: 12, 34". Removing the key, "S", "E" and ":" then leaves "12, 34",
        /// which yields 12 and 34.
        /// </summary>
        private List<long> ReturnSerialNumbers(string strKey, string strNote)
        {
            List<long> lstSerialNos = new List<long>();
            string line = strNote.Trim();
            // The singular "KEY:" form is tried first, and "KEYS:" only when it is absent.
            int intIndex = line.IndexOf(strKey + ":");
            if (intIndex < 0)
            {
                intIndex = line.IndexOf(strKey + "S:");
            }

            if (intIndex < 0)
            {
                return lstSerialNos;
            }

            // The serial and pallet sections may share one note. The other key's section is cut
            // off only when it comes after this key, so that its numbers are not read as this
            // key's. Cutting text after intIndex leaves intIndex valid for the Substring below.
            if (strKey == "SERIAL NO")
            {
                int idxPallet = line.IndexOf("PALLET NO");
                if (idxPallet > intIndex)
                {
                    line = line.Remove(idxPallet);
                }
            }
            else
            {
                int idxSerialNo = line.IndexOf("SERIAL NO");
                if (idxSerialNo > intIndex)
                {
                    line = line.Remove(idxSerialNo);
                }
            }

            line = line.Substring(intIndex);

            // Each replace is global across the remaining text, so every "S", "E" and ":" is
            // dropped, not just those in the key prefix.
            line = line.Trim().Replace(strKey, "");
            line = line.Trim().Replace("S", "");
            line = line.Trim().Replace("E", "");
            line = line.Trim().Replace(":", "");
            line = line.Trim();

            // Entries are comma separated. A negative result from ConvertToLong is treated as not
            // a number. Example: "12 X" fails as a whole, but its first space-separated token "12"
            // parses, so 12 is kept. Entries that still fail are skipped.
            foreach (string strSerial in line.Split(','))
            {
                long lngSerialNo = Converters.ConvertToLong(strSerial.Trim());
                if (lngSerialNo < 0)
                {
                    string[] strSerials = strSerial.Trim().Split(' ');
                    if (strSerials.Length > 0)
                    {
                        lngSerialNo = Converters.ConvertToLong(strSerials[0]);
                        if (lngSerialNo > -1)
                        {
                            lstSerialNos.Add(lngSerialNo);
                        }
                    }
                }
                else
                {
                    lstSerialNos.Add(lngSerialNo);
                }
            }

            return lstSerialNos;
        }

        /// <summary>
        /// Notes here store a value before its key, as in "5 CARTON". If the key appears anywhere,
        /// the "old key" pair is replaced with "new key", and the note is unchanged when that exact
        /// pair is missing. Otherwise "new key" is put at the front of the note, or becomes the
        /// whole note when it is empty. Example: old "5", new "7", key "CARTON" turns "5 CARTON"
        /// into "7 CARTON".
        /// </summary>
        private string AlterNoteByKey(string strKey, string strOrderNote, string strValue, string strOldValue)
        {
            string line = strOrderNote;
            string strOldSerial = strOldValue + " " + strKey;
            string strNewSerial = strValue + " " + strKey;
            if (line.Contains(strKey))
            {
                line = line.Replace(strOldSerial, strNewSerial);
            }
            else if (line.Length > 0)
            {
                line = (strNewSerial + " " + line);
            }
            else
            {
                line = strNewSerial;
            }

            return line.Trim();
        }

        /// <summary>
        /// Deletes every "value key" occurrence, such as "5 CARTON", using the same
        /// value-before-key layout as AlterNoteByKey.
        /// </summary>
        private string RemoveNoteByValue(string strNote, string strKey, string strVal)
        {
            string line = strNote;
            line = line.Replace(strVal + " " + strKey, "");
            return line.Trim();
        }

        /// <summary>
        /// Removes one number from the serial or pallet section of a note and keeps the other
        /// section. Example: in "SERIAL NOS: 12,34 PALLET NO: 5", removing serial "34" gives
        /// "SERIAL NOS: 12 PALLET NO: 5". Keys other than "SERIAL NO" and "PALLET NO" skip both
        /// branches and only reach the final prefix check.
        /// </summary>
        private string RemoveFromOrderNote(string strNote, string strKey, string strValue)
        {
            if (strKey == "SERIAL NO")
            {
                int intIndex = strNote.IndexOf(strKey + ":");
                if (intIndex < 0)
                {
                    intIndex = strNote.IndexOf(strKey + "S:");
                }

                // The other section's start marks where this section ends. If that section is
                // absent or comes first, the section runs to the end of the note.
                int intPalletIndex = strNote.IndexOf("PALLET NO:");
                if (intPalletIndex < 0)
                {
                    intPalletIndex = strNote.IndexOf("PALLET NOS:");
                }

                if (intIndex > -1)
                {
                    string line = strNote.Substring(intIndex);
                    if (intPalletIndex > intIndex)
                    {
                        // The -1 drops the single separator before the next key. In the example,
                        // the pallet key starts at 18, so the section is the 17 characters "SERIAL
                        // NOS: 12,34".
                        line = strNote.Substring(intIndex, intPalletIndex - intIndex - 1);
                    }

                    // This branch strips the prefixes only in their form with a following space,
                    // such as "SERIAL NOS: ".
                    line = line.Replace(strKey + "S: ", "").Trim();
                    line = line.Replace(strKey + ": ", "").Trim();

                    List<string> lst = line.Split(',').ToList();
                    // Entries are compared by numeric value, so " 34" and "34" both match "34".
                    // Only the first matching entry is removed.
                    string strRemove = lst.Find(i => Converters.ConvertToLong(i) == Converters.ConvertToLong(strValue));
                    if (strRemove != null)
                    {
                        lst.Remove(strRemove);
                    }
                    string strNewLine = string.Join(",", lst).Trim();

                    // The section text is swapped for the rebuilt list at this section's position
                    // only, so the same text elsewhere in the note stays.
                    int intLinePos = strNote.IndexOf(line, intIndex);
                    strNote = strNote.Remove(intLinePos, line.Length).Insert(intLinePos, strNewLine);
                    // When the last serial is gone, the bare "SERIAL NO:" or "SERIAL NOS:" label
                    // is removed, so that no empty section is left.
                    if (string.IsNullOrWhiteSpace(strNewLine))
                    {
                        strNote = strNote.Replace(strKey + "S: ", "").Trim();
                        strNote = strNote.Replace(strKey + ": ", "").Trim();
                    }
                }
            }
            else if (strKey == "PALLET NO")
            {
                int intIndex = strNote.IndexOf(strKey + ":");
                if (intIndex < 0)
                {
                    intIndex = strNote.IndexOf(strKey + "S:");
                }

                int intSerialIndex = strNote.IndexOf("SERIAL NO:");
                if (intSerialIndex < 0)
                {
                    intSerialIndex = strNote.IndexOf("SERIAL NOS:");
                }

                if (intIndex > -1)
                {
                    string line = strNote.Substring(intIndex);
                    if (intSerialIndex > intIndex)
                    {
                        // As in the serial branch, the -1 excludes the one separator before
                        // "SERIAL NO".
                        line = strNote.Substring(intIndex, intSerialIndex - intIndex - 1);
                    }

                    // Unlike the serial branch, the pallet prefixes are matched as "PALLET NOS:",
                    // "PALLET NOS " and "PALLET NO:" before splitting.
                    line = line.Replace(strKey + "S:", "").Trim();
                    line = line.Replace(strKey + "S ", "").Trim();
                    line = line.Replace(strKey + ":", "").Trim();

                    List<string> lst = line.Split(',').ToList();
                    string strRemove = lst.Find(i => Converters.ConvertToLong(i) == Converters.ConvertToLong(strValue));
                    if (strRemove != null)
                    {
                        lst.Remove(strRemove);
                    }
                    string strNewLine = string.Join(",", lst).Trim();

                    int intLinePos = strNote.IndexOf(line, intIndex);
                    strNote = strNote.Remove(intLinePos, line.Length).Insert(intLinePos, strNewLine);
                }
            }

            // The note is parsed again after the edit. If no numbers remain for the key, any
            // leftover "KEY:" or "KEYS:" label is stripped. This covers the pallet branch, which
            // has no empty check of its own.
            if (ReturnSerialNumbers(strKey, strNote).Count == 0)
            {
                strNote = strNote.Replace(strKey + "S:", "").Trim();
                strNote = strNote.Replace(strKey + ":", "").Trim();
            }

            return strNote.Trim();
        }

        /// <summary>
        /// Returns true as soon as any summary row's "ProductCode" equals the code of any loaded
        /// order line. Each row must contain that key.
        /// </summary>
        private bool CheckPalletExistsInOrder(List<Dictionary<string, object>> listPalletSummary)
        {
            foreach (SMSOrderDetail objOrderDetail in OrderDetailList)
            {
                if (listPalletSummary.Any(x => x["ProductCode"].ToString() == objOrderDetail.ProductCode))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Compares by numeric value, so the stored serial and the checked one need not match as
        /// text.
        /// </summary>
        private bool CheckExistsInNote(string strKey, string strNote, string strSerialNo)
        {
            return ReturnSerialNumbers(strKey, strNote).Contains(Converters.ConvertToLong(strSerialNo));
        }

        /// <summary>
        /// With several orders, all of their IDs are unlocked in one call. With one order, nothing
        /// is done until an order is selected.
        /// </summary>
        private void UnlockAll()
        {
            if (IsMultipleOrders)
            {
                DBSQLSMSOrder.UnlockAll(MyDeclaration.SQLSMSConnectionString, ProductOrder.Orders.Select(o => o.OrderID).ToList());
            }
            else
            {
                if (SelectedOrder != null)
                {
                    DBSQLSMSOrder.UnlockAll(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
                }
            }
        }

        /// <summary>
        /// Runs only when the setting locks whole orders, which is the opposite of the per-line
        /// locking in LockLineItem.
        /// </summary>
        private void LockAll()
        {
            if (AppSettings.Instance.SMSLockEntireOrder)
            {
                if (IsMultipleOrders)
                {
                    DBSQLSMSOrder.LockAll(MyDeclaration.SQLSMSConnectionString, ProductOrder.Orders.Select(o => o.OrderID).ToList());
                }
                else
                {
                    if (SelectedOrder != null)
                    {
                        DBSQLSMSOrder.LockAll(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
                    }
                }
            }
        }

        /// <summary>
        /// Used when the setting locks single lines. Any locks on the selected order are released
        /// before this line is locked, so this code leaves one locked line on that order. This
        /// overload runs on the caller's connection and optional transaction, so the locks commit
        /// or roll back with the caller's work.
        /// </summary>
        private void LockLineItem(SqlConnection scConnection, SMSOrderDetail sodOrderDetail, SqlTransaction stTransaction = null)
        {
            if (!AppSettings.Instance.SMSLockEntireOrder)
            {
                if (SelectedOrder != null)
                {
                    DBSQLSMSOrder.UnlockAll(scConnection, SelectedOrder.OrderID, stTransaction);
                }
                DBSQLSMSOrder.Lock(scConnection, sodOrderDetail, stTransaction);
            }
        }

        /// <summary>
        /// Same as the overload above, but each call uses the SMS connection string instead of a
        /// shared connection or transaction.
        /// </summary>
        private void LockLineItem(SMSOrderDetail sodOrderDetail)
        {
            if (!AppSettings.Instance.SMSLockEntireOrder)
            {
                if (SelectedOrder != null)
                {
                    DBSQLSMSOrder.UnlockAll(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
                }
                DBSQLSMSOrder.Lock(MyDeclaration.SQLSMSConnectionString, sodOrderDetail);
            }
        }

        /// <summary>
        /// Records the unpicked balance of a line on a back order for the checkout date, then marks
        /// the line complete and updates the screen. Each database step throws AlertException when
        /// it reports fewer than one affected row, which stops all later steps.
        /// </summary>
        private async Task CreateBackOrderAsync(SMSOrderDetail objOrderDetail, string strOrderNote , string strItemNote , DateTime dteCheckoutDate, BackOrderOption boOption)
        {
            decimal decBalance = 0.0000M;
            int intBackOrderID = -1;
            bool blnAllOrdersPicked = false;
            bool blnAllOrderFullyPicked = false;
            bool blnAllOrderNotFullyPicked = false;
            string strMessage;

            // The balance is measured in the unit that the line is picked in. Example: 10 KG
            // ordered with 6.5 picked gives 3.5. For other items, 10 ordered with 4 picked gives
            // 6.
            if (ReturnItemType(objOrderDetail) == "KG")
            {
                decBalance = objOrderDetail.ItemQuantity - objOrderDetail.OrderItemWeight;
            }
            else
            {
                decBalance = objOrderDetail.ItemQuantity - objOrderDetail.OrderItemQuantity;
            }

            // A line that is already partly picked gets "Not Enough" in its note. A line with
            // nothing picked gets only the given note in brackets.
            if (objOrderDetail.OrderItemQuantity > 0 || objOrderDetail.OrderItemWeight > 0)
            {
                strItemNote = " (Not Enough -  " + strItemNote + ")";
            }
            else
            {
                strItemNote = " (" + strItemNote + ")";
            }

            if (AppSettings.Instance.EnableOrderItemNoteToBackOrder)
            {
                strItemNote = objOrderDetail.OrderItemNote + ' ' + strItemNote;
            }

            // A result of -1 means no back order exists for this order and date, so a new one is
            // created. Any other ID has the balance appended to that back order.
            intBackOrderID = DBSQLSMSOrder.CheckForBackOrder(
                MyDeclaration.SQLSMSConnectionString,
                SelectedOrder.OrderID,
                SelectedOrder.CompanyID,
                SelectedOrder.OrderNo,
                dteCheckoutDate);
            if (intBackOrderID == -1)
            {
                if (DBSQLSMSOrder.CreateNewBackOrder(
                    MyDeclaration.SQLSMSConnectionString,
                    SelectedOrder.OrderID,
                    objOrderDetail.ProductID,
                    strOrderNote,
                    strItemNote,
                    dteCheckoutDate,
                    decBalance) < 1)
                {
                    throw new AlertException("Unable to create a back order!");
                }

                strMessage = "Successfully Created a Back Order for " + "(" + dteCheckoutDate.ToString() + ")!";
            }
            else
            {
                if (DBSQLSMSOrder.AppendToBackOrder(
                    MyDeclaration.SQLSMSConnectionString,
                    intBackOrderID,
                    SelectedOrder.OrderID,
                    objOrderDetail.ProductID,
                    strItemNote,
                    dteCheckoutDate,
                    decBalance) < 1)
                {
                    throw new AlertException("Unable to append to a back order!");
                }

                strMessage = "Successfully Appended to Back Order (" + intBackOrderID + ")" + " for " + "(" + dteCheckoutDate.ToString() + ")!";
            }

            if (DBSQLSMSOrderDetail.CheckOrderPicked(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID))
            {
                blnAllOrdersPicked = true;
            }
            else
            {
                blnAllOrdersPicked = false;
            }
            
            // The "not fully picked" flag is always the inverse of the "fully picked" flag.
            if (DBSQLSMSOrderDetail.CheckOrderFullyPicked(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID))
            {
                blnAllOrderFullyPicked = true;
                blnAllOrderNotFullyPicked = false;
            }
            else
            {
                blnAllOrderFullyPicked = false;
                blnAllOrderNotFullyPicked = true;
            }

            if (DBSQLSMSOrder.SetOrderActive(
                MyDeclaration.SQLSMSConnectionString, 
                SelectedOrder.OrderID, 
                blnAllOrdersPicked, 
                blnAllOrderFullyPicked,
                blnAllOrderNotFullyPicked) < 1)
            {
                throw new AlertException("Unable to update the order!");
            }

            // The detail is completed with the back-order note. ProductPick is then set on the
            // in-memory line so that the screen matches the database.
            if (DBSQLSMSOrderDetail.Complete(MyDeclaration.SQLSMSConnectionString, objOrderDetail.OrderID, objOrderDetail.ProductID, strItemNote) < 1)
            {
                throw new AlertException("Unable to pick order detail!");
            }

            objOrderDetail.ProductPick = true;

            await Alert("Success", strMessage, "OK");

            // A picked line leaves the list only when picked items are hidden. Selection then
            // resets to the first line before the completion check and the email step.
            if (!m_blnShowPickedItems)
            {
                OrderDetailList.Remove(objOrderDetail);
            }

            SelectFirstIndex();
            CheckOrderComplete();
            PopupClose();
            await EmailNoProduct(boOption,objOrderDetail.OrderID,objOrderDetail.ProductID,dteCheckoutDate);
        }

        /// <summary>
        /// Steps forward one day at a time, up to seven checks, until the weekday name is in
        /// DeliveryDays. Example: a Saturday with only "Monday" listed returns the date two days
        /// later. If no day matches, the result is seven days after the input.
        /// </summary>
        private DateTime FindDeliveryDate(DateTime dteDate)
        {
            for (int i = 0; i < 7; i++)
            {
                if (DeliveryDays.Contains(dteDate.DayOfWeek.ToString()))
                {
                    return dteDate;
                }

                dteDate = dteDate.AddDays(1);
            }

            return dteDate;
        }

        /// <summary>
        /// The other rows are unselected first, so that only the row scrolled to stays selected.
        /// </summary>
        private void ScrollToItem(int intIndex)
        {
            if (OrderDetailList.Count > 0 && ListView != null && intIndex >= 0)
            {
                UnselectAll();

                ListView.LayoutManager.ScrollToRowIndex(intIndex);
                OrderDetailList[intIndex].Select();
            }
        }

        /// <summary>
        /// Resets ItemIndex to 0 and selects that line. With several orders, SelectMultipleOrder is
        /// also called. Nothing changes when the list is empty.
        /// </summary>
        private void SelectFirstIndex()
        {
            if (OrderDetailList.Count > 0)
            {
                UnselectAll();

                ItemIndex = 0;
                OrderDetailList[ItemIndex].Select();

                if (IsMultipleOrders)
                {
                    SelectMultipleOrder();
                }
                IsPopup = false;
            }
        }
        //SM- 30124 Customer label quanity
        private async void PrintCustomerLabelQty()
        {
            // Both the printing flag and the printer flag must be set. Otherwise an error is shown
            // and no question is asked.
            if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
            {
                if (await Alert("Alert", "Do you wish to print a customer label?", "Yes", "No"))
                {                    
                    PopupShow(7);
                }
            }
            else
            {
                await Error("Error", "Printing unavailable!", "Ok");
            }
        }

        private void RemoveSerialPopup()
        {
            PopupShow(8);
        }

        private void RemovePalletPopup()
        {
            PopupShow(9);
        }

        /// <summary>
        /// Returns the index of the scanned product's line in OrderDetailList. Codes are compared
        /// ordinally, ignoring case. With several orders, a line must also belong to SelectedOrder,
        /// which must be set.
        /// </summary>
        private int FindProduct(string strProductCode)
        {
            int intIndex = -1;

            if (IsMultipleOrders)
            {
                if (SelectedOrder == null)
                {
                    throw new AlertException("Select an item from the list!");
                }

                // When substitutes are loaded, an exact code match wins. Otherwise the substitutes
                // whose SubstituteCode equals the scanned code are tried in ascending
                // SubstituteOrder, and the first one whose product has a line is returned. This
                // path does not check replacement codes.
                if (m_lstProductSubstitutes.Count > 0)
                {
                    SMSOrderDetail od = OrderDetailList.FirstOrDefault(i => (i.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)) && i.OrderID == SelectedOrder.OrderID);
                    if (od != null)
                    {
                        intIndex = OrderDetailList.IndexOf(od);
                    }
                    else
                    {
                        foreach (ProductSubstitute psSub in m_lstProductSubstitutes.Where(i => i.SubstituteCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)).OrderBy(i => i.SubstituteOrder).ToList())
                        {
                            od = OrderDetailList.FirstOrDefault(i => (i.ProductCode.Equals(psSub.ProductCode, StringComparison.OrdinalIgnoreCase)) && i.OrderID == SelectedOrder.OrderID);
                            if (od != null)
                            {
                                return OrderDetailList.IndexOf(od);
                            }
                        }

                        intIndex = -1;
                    }
                }
                else
                {
                    // Without substitutes, a line matches on its own code or on any of its
                    // replacement codes.
                    SMSOrderDetail od = OrderDetailList.FirstOrDefault(i => (i.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase) || i.ProductReplacementCodes.Contains(strProductCode, StringComparer.OrdinalIgnoreCase)) && i.OrderID == SelectedOrder.OrderID);
                    intIndex = OrderDetailList.IndexOf(od);
                }
            }
            else
            {
                if (m_lstProductSubstitutes.Count > 0)
                {
                    SMSOrderDetail od = OrderDetailList.FirstOrDefault(i => i.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase));
                    if (od != null)
                    {
                        intIndex = OrderDetailList.IndexOf(od);
                    }
                    else
                    {
                        foreach (ProductSubstitute psSub in m_lstProductSubstitutes.Where(i => i.SubstituteCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase)).OrderBy(i => i.SubstituteOrder).ToList())
                        {
                            od = OrderDetailList.FirstOrDefault(i => i.ProductCode.Equals(psSub.ProductCode, StringComparison.OrdinalIgnoreCase));
                            if (od != null)
                            {
                                return OrderDetailList.IndexOf(od);
                            }
                        }

                        intIndex = -1;
                    }
                }
                else
                {
                    SMSOrderDetail od = OrderDetailList.FirstOrDefault(i => i.ProductCode.Equals(strProductCode, StringComparison.OrdinalIgnoreCase) || i.ProductReplacementCodes.Contains(strProductCode, StringComparer.OrdinalIgnoreCase));
                    intIndex = OrderDetailList.IndexOf(od);
                }
            }
            
            return intIndex;
        }

        /// <summary>
        /// Used only for orders without a sales order. The scanned product's line is added or
        /// updated at the company's price, on the caller's connection and transaction.
        /// </summary>
        private async Task CheckOrderDetailNoSO(
            SqlConnection scConnection,
            string strProductCode,
            bool blnWeightBased,
            decimal decQty,
            decimal decWgt,
            decimal decPieces,
            SqlTransaction stTransaction = null)
        {
            if (m_blnIsNoSO)
            {
                decimal decNewPrice = 0M;
                int intPricingLevel = -1;
                // A company missing from the local database leaves the pricing level at -1, and
                // that value is still passed to the price logic.
                Company company = App.Database.GetCompany(SelectedOrder.CompanyID);
                if (company != null)
                {
                    intPricingLevel = company.CompanyPricingLevel;
                }
                SMSProduct product = App.Database.GetSMSProduct(strProductCode, true);
                if (product == null)
                {
                    throw new AlertException("Product (" + strProductCode + ") does not exist in SMS, Please check data!");
                }

                SMSPricings objPricing = new SMSPricings(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.SQLSMSConnectionString);
                decNewPrice = objPricing.GetCompanyProductPriceLogic(strProductCode, SelectedOrder.CompanyID, DateTime.Now, intPricingLevel);

                SMSOrderDetail objOrderDetail = await DBSQLSMSOrderDetail.InsertOrUpdate(scConnection, SelectedOrder.OrderID, product.ProductID, decNewPrice, decWgt, blnWeightBased, string.Empty, decQty, product.ProductTypeOrder, stTransaction);

                // The stored line replaces the existing entry for this product, or is appended
                // when FindProduct finds none.
                int index = FindProduct(strProductCode);
                if (index < 0)
                {
                    OrderDetailList.Add(objOrderDetail);
                }
                else
                {
                    OrderDetailList[index] = objOrderDetail;
                }
            }
        }

        /// <summary>
        /// Returns false after an alert when the new pick would exceed the allowed amount, and true
        /// otherwise. No limit applies to orders without a sales order.
        /// </summary>
        private async Task<bool> CheckMaxWgtTolerance(SMSOrderDetail objOrderDetail, decimal decWeight, decimal decQty)
        {
            if (!m_blnIsNoSO)
            {
                // Prompt if over max wgt tolerance
                if (ReturnItemType(objOrderDetail) == "KG")
                {
                    // For KG lines, PickMaxWgtTolerance is a percentage above the ordered weight,
                    // and a value of 0 or less means no limit.
                    if (PickMaxWgtTolerance > 0)
                    {
                        decimal decTotalWgt = objOrderDetail.OrderItemWeight + decWeight;
                        // Example: 10 ordered with a tolerance of 10 allows 11. With 8 picked, a
                        // new 3.5 makes 11.5, so the pick is refused and the alert shows 2
                        // remaining.
                        decimal decSlackWeight = objOrderDetail.ItemQuantity + (objOrderDetail.ItemQuantity * PickMaxWgtTolerance / 100);
                        if (decTotalWgt > decSlackWeight)
                        {
                            decimal decWgtRemaining = objOrderDetail.ItemQuantity - objOrderDetail.OrderItemWeight;

                            await Alert("Alert", "WEIGHT TOLERANCE EXCEEDED! PICK WEIGHT REMAINING: (" + decWgtRemaining + ")!", "Ok");
                            return false;
                        }
                    }
                }
                else
                {
                    // Other items allow no excess. Example: 5 ordered with 4 picked refuses a new
                    // pick of 2.
                    decimal decTotalQty = objOrderDetail.OrderItemQuantity + decQty;
                    decimal decSlackQty = objOrderDetail.ItemQuantity;
                    if (decTotalQty > decSlackQty)
                    {
                        await Alert("Alert", "ORDER QUANTITY EXCEEDED!", "Ok");
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Runs only when the line-done prompt is on. It names the line at ItemIndex as the next
        /// item, so ItemIndex must already point into the list.
        /// </summary>
        private async void PromptPickDone(SMSOrderDetail sodCurrent)
        {
            if (m_blnPromptLineDone)
            { 
                if(OrderDetailList.Count > 0)
                    await Alert("Order Picked", "[" + sodCurrent.Description + "] has been picked!\n\nNext to pick is [" + OrderDetailList[ItemIndex].Description + "]!", "Ok");
            }
        }

        /// <summary>
        /// Totals are recalculated only when the carton recount setting is on, over all orders or
        /// over the selected order.
        /// </summary>
        private void SumCartonCounts()
        {
            if (AppSettings.Instance.OrderPickingRecalcCartonCount)
            {
                if (IsMultipleOrders)
                {
                    SMSOrder.SumCartonCount(AppSettings.Instance.SQLSMSConnectionString, ProductOrder.Orders);
                }
                else
                {
                    SMSOrder.SumCartonCount(AppSettings.Instance.SQLSMSConnectionString, SelectedOrder);
                }                    
            }
        }

        /// <summary>
        /// An empty list counts as fully picked. Carton counts are summed on every path that
        /// returns true.
        /// </summary>
        private bool CheckIfFullyPicked()
        {
            if (OrderDetailList.Count < 1)
            {
                SumCartonCounts();
                return true;
            }

            if (OrderDetailList.FirstOrDefault(o => (!o.CheckOrderFullyPicked())) == null)
            {
                SumCartonCounts();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Loads the pick lines through its own SMS connection. The passed connection is used only
        /// for bin numbers and stock on hand. Throws AlertException when no order is selected.
        /// </summary>
        private async Task SetOrderDetails(SqlConnection scConnection)
        {
            using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
            {
                await scConnectionSMS.OpenAsync();
                try
                {
                    List<SMSOrderDetail> list = new List<SMSOrderDetail>();
                    if (SelectedOrder == null)
                    {
                        throw new AlertException("Unable to populate the order. Please see supervisor!");
                    }
                    else
                    {
                        if (IsMultipleOrders)
                        {
                            list = await DBSQLSMSOrderDetail.GetPickOrderDetails(scConnectionSMS, ProductOrder, SelectedOrder.ProductLocation, m_blnShowPickedItems);
                        }
                        else
                        {
                            list = await DBSQLSMSOrderDetail.GetPickOrderDetailsByID(scConnectionSMS, SelectedOrder.OrderID, SelectedOrder.ProductLocation, m_blnShowPickedItems);
                        }
                    }

                    // Bin and stock data are filled from PreviousLocation only when it is set, or
                    // from the picking bin location for the other layout. The lists are filled in
                    // place.
                    if (IsMegaMusic)
                    {
                        if (PreviousLocation != null)
                        {
                            DBSQLProduct.SetProductBinNos(scConnection, PreviousLocation.PalletLocationDescription, ref list);
                            DBSQLProduct.SetStockOnHand(scConnection, PreviousLocation.PalletLocationDescription, ref list);
                        }
                    }
                    else if (IsVisionCustom)
                    {
                        DBSQLProduct.SetProductBinNos(scConnection, m_strPickingOrderBinNoLocation, ref list);
                        DBSQLProduct.SetStockOnHand(scConnection, m_strPickingOrderBinNoLocation, ref list);
                    }

                    // A new collection replaces the old one, so any index held for the old list
                    // may no longer match.
                    OrderDetailList = new ObservableRangeCollection<SMSOrderDetail>(list);

                    // DeliveryDays is reloaded here and then read by FindDeliveryDate.
                    DeliveryDays = DBSQLXDeliveryDays.GetDeliveryDays(scConnectionSMS);
                }
                finally
                {
                    scConnectionSMS.Close();
                }
            }
        }

        /// <summary>
        /// Opens the main connection for SetOrderDetails, which opens the SMS connection as well,
        /// so both are open while the lines load.
        /// </summary>
        private async Task RefreshOrderDetails()
        {
            //Refresh order detail.
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                try
                {
                    await SetOrderDetails(scConnection);
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
        #endregion
    }
}
