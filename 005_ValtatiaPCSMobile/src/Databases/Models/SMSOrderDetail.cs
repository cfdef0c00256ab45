/*
 * Holds one order line, keyed in the database by OrderID and ProductID, as a bindable object whose
 * setters raise PropertyChanged so a list bound to it repaints when quantities, notes or colours
 * change. Selection and status helpers only swap TextColour and BackgroundColour, while the pick
 * checks compare OrderItemQuantity with ItemQuantity. SQL helpers write the line back to
 * OrdersDetails, count its TRANSACTION rows, or undo a pick by resetting pallet details, pallets
 * and transactions. Pallet and serial numbers are not stored in their own columns;
 * ReturnSerialNumbers parses them out of OrderItemNote, and ClearLinePick uses that parsed count
 * together with the number of released transactions to lower the parent order's pallet and carton
 * totals.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Queries against OrdersDetails match on OrderID plus ProductID, while queries against
    /// TRANSACTION match on OrderID plus ProductCode, so both keys must be filled before any
    /// database method is called.
    /// </summary>
    public class SMSOrderDetail : INotifyPropertyChanged
    {
        #region Private Variables

        private decimal m_decItemQuantity;
        private decimal m_decOrderItemWeight;
        private decimal m_decOrderItemQuantity;
        private string m_strOrderDescription;
        private string m_strProductDescription;
        private string m_strOrderItemNote;
        private int m_intCredit;
        /// <summary>
        /// A new line starts out unselected with normal text; Deselect and GreyOut put the
        /// background back to transparent.
        /// </summary>
        private Color m_colBackgroundColour = Color.Transparent;
        private Color m_colTextColour = Color.Black;

        /// <summary>
        /// These public flags are set by the loader rather than by a property setter, so changing
        /// them raises no PropertyChanged. ReturnItemType reads ProductPiecesDependant and
        /// ClearLinePick reads ProductTraceable.
        /// </summary>
        public bool ProductWeightExceeded;
        public bool ProductPiecesDependant;
        public bool ProductTraceable;

        #endregion
        #region Event Drivers

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
        #region Variables and Properties

        public int OrderID { get; set; }
        public int ProductID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription
        {
            get => m_strProductDescription;
            set
            {
                m_strProductDescription = value;
                NotifyChanged();
            }
        }
        public string OrderItemType { get; set; }
        public decimal ItemUnitPrice { get; set; }
        public decimal OrderItemCost { get; set; }
        public decimal ItemQuantity
        {
            get => m_decItemQuantity;
            set
            {
                m_decItemQuantity = value;
                NotifyChanged();
            }
        }
        public decimal OrderItemWeight
        {
            get => m_decOrderItemWeight;
            set
            {
                m_decOrderItemWeight = value;
                NotifyChanged();
            }
        }
        public bool ProductPick { get; set; }
        public bool OrderItemWeightBased { get; set; }
        public string OrderItemNote
        {
            get => m_strOrderItemNote;
            set
            {
                m_strOrderItemNote = value;
                NotifyChanged();
            }
        }
        public decimal OrderItemQuantity
        {
            get => m_decOrderItemQuantity;
            set
            {
                m_decOrderItemQuantity = value;
                NotifyChanged();
            }
        }
        public bool OrdersDetailLock { get; set; }
        public DateTime OrdersDetailLockDate { get; set; }
        public string OrdersDetailLockMachine { get; set; }
        public int OrdersDetailCartonCount { get; set; }
        public int OrdersDetailCartonPicked { get; set; }
        public string OrderDescription
        {
            get => m_strOrderDescription;
            set
            {
                m_strOrderDescription = value;
                NotifyChanged();
            }
        }
        /// <summary>
        /// Shows the customer name when it has any non-blank text and falls back to ProductCode
        /// otherwise; CustomerName defaults to an empty string, so a new line shows its product
        /// code.
        /// </summary>
        public string Description
        {
            get
            {
                if (string.IsNullOrWhiteSpace(CustomerName))
                {
                    return ProductCode;
                }
                return CustomerName;
            }
        }
        public decimal OrderDetailPackageSize { get; set; }
        public global::Xamarin.Forms.Color TextColour
        {
            get => m_colTextColour;
            set
            {
                m_colTextColour = value;
                NotifyChanged();
            }
        }
        public global::Xamarin.Forms.Color BackgroundColour
        {
            get => m_colBackgroundColour;
            set
            {
                m_colBackgroundColour = value;
                NotifyChanged();
            }
        }
        public decimal ProductStockOnHand { get; set; }
        /// <summary>
        /// Both lists start empty, so reading them never yields null unless a caller assigns null.
        /// Clone copies only the references, so a clone and its source share these lists.
        /// </summary>
        public List<string> ProductReplacementCodes { get; set; } = new List<string>();
        public List<string> AppendedNotes { get; set; } = new List<string>();
        public string ProductBinNo { get; set; } = string.Empty;
        /// <summary>
        /// Reads the same text as OrderItemNote, which is also where the pallet and serial numbers
        /// are parsed from.
        /// </summary>
        public string ItemLocation
        {
            get
            {
                return OrderItemNote;
            }
        }
        public string CustomerName { get; set; } = string.Empty;
        public int Credit
        {
            get => m_intCredit;
            set
            {
                m_intCredit = value;
                NotifyChanged();
            }
        }

        #endregion
        #region Public Methods

        /// <summary>
        /// CallerMemberName fills in the name of the calling property, so each setter raises the
        /// event for itself. The event fires on every assignment, even when the new value equals
        /// the old one.
        /// </summary>
        void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }
        /// <summary>
        /// MemberwiseClone makes a shallow copy. Reference members, meaning the two lists and the
        /// PropertyChanged delegate with its subscribers, are shared with the original rather than
        /// duplicated.
        /// </summary>
        public SMSOrderDetail Clone()
        {
            return (SMSOrderDetail)MemberwiseClone();
        }
        /// <summary>
        /// Going through the BackgroundColour setter raises PropertyChanged, which is what makes a
        /// bound row repaint in the highlight colour.
        /// </summary>
        public void Select()
        {
            BackgroundColour = Color.FromArgb(68, 156, 219);
        }
        public void Deselect()
        {
            BackgroundColour = global::Xamarin.Forms.Color.Transparent;
        }
        /// <summary>
        /// Resets the background as well as the text colour, so a line that was selected does not
        /// stay highlighted after it is greyed out.
        /// </summary>
        public void GreyOut()
        {
            TextColour = global::Xamarin.Forms.Color.Gray;
            BackgroundColour = global::Xamarin.Forms.Color.Transparent;
        }
        public void Changed()
        {
            TextColour = global::Xamarin.Forms.Color.Green;
        }
        /// <summary>
        /// A lock counts only when it is held by another device. A line locked under this device's
        /// own DeviceName returns false, so the same device can go back to the line.
        /// </summary>
        public bool IsLocked()
        {
            return (OrdersDetailLock && OrdersDetailLockMachine != AppSettings.Instance.DeviceName);
        }
        /// <summary>
        /// Uses the same test as CheckOrderFullyPicked but throws an AlertException instead of
        /// returning false. For example, with ProductPick true, ItemQuantity 10 and
        /// OrderItemQuantity 10 the call throws, while OrderItemQuantity 9 lets it return.
        /// </summary>
        public void IsPicked()
        {
            if (ProductPick && OrderItemQuantity >= ItemQuantity)
            {
                throw new AlertException($"Product ({ProductCode}) has already been picked!");
            }
        }
        public bool CheckOrderFullyPicked()
        {
            return (ProductPick && OrderItemQuantity >= ItemQuantity);
        }
        /// <summary>
        /// Unlike CheckOrderFullyPicked, this ignores the ProductPick flag and compares only the
        /// two quantities.
        /// </summary>
        public bool IsQtyPicked()
        {
            return OrderItemQuantity >= ItemQuantity;
        }
        /// <summary>
        /// Writes only the ProductPick flag. The optional transaction lets the caller group this
        /// write with other updates on the same connection.
        /// </summary>
        public void SetPicked(SqlConnection scConnection, SqlTransaction stTransaction = null)
        {
            using (SqlCommand scCommand = new SqlCommand("UPDATE [OrdersDetails] SET [ProductPick] = @ProductPick WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = ProductID;
                scCommand.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = ProductPick;
                scCommand.ExecuteNonQuery();
            }
        }
        /// <summary>
        /// Writes the quantity, weight, note and carton fields back in one statement and returns
        /// the number of rows affected, which is 0 when no OrdersDetails row matches the key.
        /// </summary>
        public int UpdateOrderDetail(SqlConnection scConnection, SqlTransaction stTransaction = null)
        {
            int intRow;

            using (SqlCommand scCommand = new SqlCommand("UPDATE [OrdersDetails] SET [OrderItemWeight] = @ItemWeight, [OrderItemQuantity] = @OrderItemQuantity, [ItemQuantity] = @ItemQuantity, [OrderItemNote] = @ItemNote, [OrdersDetailCartonCount] = @OrdersDetailCartonCount, [OrdersDetailCartonPicked] = @OrdersDetailCartonPicked WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = ProductID;
                scCommand.Parameters.Add("@ItemWeight", SqlDbType.Decimal).Value = OrderItemWeight;
                scCommand.Parameters.Add("@OrderItemQuantity", SqlDbType.Decimal).Value = OrderItemQuantity;
                scCommand.Parameters.Add("@ItemQuantity", SqlDbType.Decimal).Value = ItemQuantity;
                scCommand.Parameters.Add("@ItemNote", SqlDbType.VarChar).Value = OrderItemNote;
                scCommand.Parameters.Add("@OrdersDetailCartonCount", SqlDbType.Int).Value = OrdersDetailCartonCount;
                scCommand.Parameters.Add("@OrdersDetailCartonPicked", SqlDbType.Int).Value = OrdersDetailCartonPicked;
                intRow = scCommand.ExecuteNonQuery();
            }

            return intRow;
        }
        /// <summary>
        /// For example, with the setting on, ProductDescription "Beef", note "Chilled" and size
        /// 2.5, the result is "Beef (Chilled, 2.50kg)". A package size of -1 or the setting turned
        /// off gives "Beef (Chilled)", and with a blank note that branch yields "Beef ()".
        /// </summary>
        public void SetDescription()
        {
            if (AppSettings.Instance.OrderPickingShowSizeInDescription && OrderDetailPackageSize > -1)
            {
                if (string.IsNullOrWhiteSpace(OrderItemNote))
                {
                    OrderDescription = $"{ProductDescription} ({OrderDetailPackageSize:F2}kg)";
                }
                else
                {
                    OrderDescription = $"{ProductDescription} ({OrderItemNote}, {OrderDetailPackageSize:F2}kg)";
                }
            }
            else
            {
                OrderDescription = ProductDescription + " (" + OrderItemNote + ")";
            }
        }
        /// <summary>
        /// Normalises OrderItemType to a unit code. "Kilo" becomes "KG" and "Cartons" becomes "CTN"
        /// straight away. Any other value is looked up in the abbreviation list by FullString or
        /// AbbreviatedString, ignoring case. OrderItemType must not be null because ToUpper is
        /// called on it.
        /// </summary>
        string ReturnItemType(List<xAbbreviatedType> lstAbbreviatedTypes)
        {
            string strType = OrderItemType.ToUpper();

            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
            }

            if (strType == "CTN")
            {
                return strType;
            }

            if (strType == "KG")
            {
                return strType;
            }

            // strType is already upper case at this point, so upper-casing both list columns makes
            // the match case-insensitive. For example, "Box" matches an entry whose FullString is
            // "BOX".
            xAbbreviatedType abType = lstAbbreviatedTypes.FirstOrDefault(c => c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);

            // AbbreviatedType is used as stored and is not upper-cased, so the second switch only
            // normalises it when it is already in upper case.
            if (abType is object && !string.IsNullOrWhiteSpace(abType.AbbreviatedType))
            {
                strType = abType.AbbreviatedType;
            }

            // Runs the mapping again because the abbreviation can itself be a kilo or carton
            // spelling. Anything else becomes "PCS" only for pieces-dependant products; otherwise
            // the value is returned unchanged. For example, "EACH" with ProductPiecesDependant set
            // returns "PCS".
            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
                default:
                    if (ProductPiecesDependant)
                    {
                        strType = "PCS";
                    }
                    break;
            }

            return strType;
        }
        /// <summary>
        /// Parses comma-separated numbers that follow strKey plus ":" (or the plural strKey plus
        /// "S:") in OrderItemNote and returns an empty list when neither marker appears.
        /// OrderItemNote must be non-null because Trim is called on it.
        /// </summary>
        public List<long> ReturnSerialNumbers(string strKey)
        {
            string item = OrderItemNote;
            List<long> lstSerialIDs = new List<long>();
            string strSubString = item.Trim();
            int intIndex = strSubString.IndexOf(strKey + ":");

            if (intIndex < 0)
            {
                intIndex = strSubString.IndexOf(strKey + "S:");
            }

            if (intIndex < 0)
            {
                return lstSerialIDs;
            }

            // Each marker's section is cut off where the other marker begins, but only when that
            // other marker comes later in the note, so the numbers of one kind are not mixed with
            // the other.
            if (strKey == "SERIAL NO")
            {
                int intNextIndex = strSubString.IndexOf("PALLET NO");

                if (intNextIndex > intIndex)
                {
                    strSubString = strSubString.Remove(intNextIndex);
                }
            }
            else
            {
                int intNextIndex = strSubString.IndexOf("SERIAL NO");

                if (intNextIndex > intIndex)
                {
                    strSubString = strSubString.Remove(intNextIndex);
                }
            }

            // The tail is removed before the Substring call and always lies after intIndex, so
            // intIndex is still valid here.
            strSubString = strSubString.Substring(intIndex);
            // After the key text is removed, every "S", "E" and ":" character is stripped wherever
            // it appears. For example, "PALLET NO: 12, 15 SERIAL NO: 7" with key "PALLET NO" is
            // cut to "PALLET NO: 12, 15 " and ends up as "12, 15".
            strSubString = strSubString.Trim().Replace(strKey, "");
            strSubString = strSubString.Trim().Replace("S", "");
            strSubString = strSubString.Trim().Replace("E", "");
            strSubString = strSubString.Trim().Replace(":", "");
            strSubString = strSubString.Trim();
            string[] strSerialArray = strSubString.Split(',');

            foreach (string strSerial in strSerialArray)
            {
                long lngSerialID = Converters.ConvertToLong(strSerial.Trim());

                // A negative result from the converter is treated as unparsed. The entry is then
                // split on spaces and only its first word is tried, so "15 KG" still yields 15,
                // while an entry whose first word also fails is dropped.
                if (lngSerialID < 0)
                {
                    string[] arrSerial = strSerial.Trim().Split(' ');

                    if (arrSerial?.Length > 0)
                    {
                        lngSerialID = Converters.ConvertToLong(arrSerial[0]);

                        if (lngSerialID > -1)
                        {
                            lstSerialIDs.Add(lngSerialID);
                        }
                    }
                }
                else
                {
                    lstSerialIDs.Add(lngSerialID);
                }
            }

            return lstSerialIDs;
        }
        /// <summary>
        /// Counts the pallet numbers written in the note, not rows in any pallet table.
        /// </summary>
        public int PalletCount()
        {
            return ReturnSerialNumbers("PALLET NO").Count;
        }
        /// <summary>
        /// Returns the number of TRANSACTION rows tied to this order and product code, or 0 when
        /// the scalar result is null.
        /// </summary>
        public int PickCount(SqlConnection scConnection)
        {
            int intCount = 0;

            using (SqlCommand scCommand = new SqlCommand("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldTransactionOrderID] = @fldTransactionOrderID AND [fldProductCode] = @fldProductCode;", scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = ProductCode;
                scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int).Value = OrderID;
                object objResult = scCommand.ExecuteScalar();

                if (objResult is object)
                {
                    intCount = Converters.ConvertToInteger(objResult.ToString());
                }
            }

            return intCount;
        }
        /// <summary>
        /// Undoes the pick for this line. Non-traceable products, unless the per-transaction
        /// setting is on, are handed to NonTraceable.ClearPick and nothing else runs. Traceable
        /// lines reset pallet details and pallets first, because both queries find their rows by
        /// joining TRANSACTION on fldTransactionOrderID, which ClearTransactions then sets to NULL;
        /// running ClearTransactions first would leave those joins matching nothing.
        /// </summary>
        public void ClearLinePick(SqlConnection scConnection, SMSOrder soOrder, List<xAbbreviatedType> lstAbbreviatedTypes, bool blnCartonCountIncrement)
        {
            if (!ProductTraceable && !AppSettings.Instance.NonTraceablePerTransaction)
            {
                NonTraceable.ClearPick(scConnection, ProductCode, OrderID);
                return;
            }

            ClearPalletDetails(scConnection);
            ClearPallets(scConnection);

            int intPalletCount = PalletCount();

            // Both order totals are clamped at zero. For example, an OrderPalletCount of 1 with
            // two pallet numbers in the note ends at 0, not -1.
            soOrder.OrderPalletCount -= intPalletCount;

            if (soOrder.OrderPalletCount < 0)
            {
                soOrder.OrderPalletCount = 0;
            }

            int intTran = ClearTransactions(scConnection);

            // Each released transaction row counts as one carton. The carton total is lowered for
            // every unit type except "PCS", and for "PCS" too when blnCartonCountIncrement is set.
            // For example, OrderCartonCount 5 with 8 released rows becomes 0.
            if (ReturnItemType(lstAbbreviatedTypes) != "PCS" || blnCartonCountIncrement)
            {
                soOrder.OrderCartonCount -= intTran;

                if (soOrder.OrderCartonCount < 0)
                {
                    soOrder.OrderCartonCount = 0;
                }
            }
        }
        /// <summary>
        /// Sets fldPalletCartonSold back to 0 on every pallet detail linked to this line's
        /// transactions and returns the number of rows changed.
        /// </summary>
        public int ClearPalletDetails(SqlConnection scConnection)
        {
            int intRow = 0;

            using (SqlCommand scCommand = new SqlCommand("UPDATE pd SET pd.[fldPalletCartonSold] = 0 FROM [TRANSACTION] t INNER JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] WHERE t.[fldTransactionOrderID] = @fldTransactionOrderID AND t.[fldProductCode] = @fldProductCode;", scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = ProductCode;
                scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int).Value = OrderID;
                intRow = scCommand.ExecuteNonQuery();
            }

            return intRow;
        }
        /// <summary>
        /// Moves every pallet linked to this line's transactions to the first location whose
        /// description contains "Stock". If no such location exists, the variable keeps its
        /// starting value of 0 and the pallets get location 0.
        /// </summary>
        public int ClearPallets(SqlConnection scConnection)
        {
            int intRow = 0;

            using (SqlCommand scCommand = new SqlCommand("DECLARE @StockPalletLocationID AS BIGINT = 0; " +
                                                         "SELECT TOP(1) @StockPalletLocationID = [fldPalletLocationID] FROM [PalletLocation] WHERE [fldPalletLocationDescription] LIKE '%Stock%'; " +
                                                         "UPDATE p " +
                                                         "SET p.[fldPalletLocationID] = @StockPalletLocationID " +
                                                         "FROM [TRANSACTION] t INNER JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] INNER JOIN [PALLET] p ON p.[fldPalletID] = pd.[fldPalletID] " +
                                                         "WHERE t.[fldTransactionOrderID] = @fldTransactionOrderID AND t.[fldProductCode] = @fldProductCode;", scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = ProductCode;
                scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int).Value = OrderID;
                intRow = scCommand.ExecuteNonQuery();
            }

            return intRow;
        }
        /// <summary>
        /// Returns every matching transaction to the first state whose description contains
        /// "stock", clears the sold flag, customer and note, and detaches it from the order. The
        /// returned row count is what ClearLinePick subtracts from the carton total.
        /// </summary>
        public int ClearTransactions(SqlConnection scConnection)
        {
            int intRow = 0;

            using (SqlCommand scCommand = new SqlCommand("DECLARE @StockTransactionStateID AS BIGINT = 0; " +
                "SELECT TOP (1) @StockTransactionStateID = [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'; " +
                "UPDATE [Transaction] SET " +
                "[fldTransactionStateID] = @StockTransactionStateID, [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL " +
                "WHERE [fldTransactionOrderID] = @fldTransactionOrderID AND [fldProductCode] = @fldProductCode;", scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = ProductCode;
                scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int).Value = OrderID;
                intRow = scCommand.ExecuteNonQuery();
            }

            return intRow;
        }
        /// <summary>
        /// Same reset as the overload above, but applied to at most intQty rows. TOP in an UPDATE
        /// with no ORDER BY leaves SQL Server free to choose which matching rows it changes, and an
        /// intQty of 0 changes none. intQty is an int, so only digits and a sign can be spliced
        /// into the text.
        /// </summary>
        public int ClearTransactions(SqlConnection scConnection, int intQty)
        {
            int intRow = 0;

            using (SqlCommand scCommand = new SqlCommand("DECLARE @StockTransactionStateID AS BIGINT = 0; " +
                "SELECT TOP (1) @StockTransactionStateID = [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'; " +
                "UPDATE TOP(" + $"{intQty}" + ") [Transaction] SET " +
                "[fldTransactionStateID] = @StockTransactionStateID, [fldTransactionSold] = 0, [fldTransactionCustomer] = '', [fldTrasnactionNote] = '', [fldTransactionOrderID] = NULL " +
                "WHERE [fldTransactionOrderID] = @fldTransactionOrderID AND [fldProductCode] = @fldProductCode;", scConnection))
            {
                scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = ProductCode;
                scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int).Value = OrderID;
                intRow = scCommand.ExecuteNonQuery();
            }

            return intRow;
        }
        /// <summary>
        /// Opens and closes its own connection around the shared-connection overload, so it does
        /// not join any transaction the caller holds.
        /// </summary>
        public int GetCartonCounts(string strConnection)
        {
            int intRow = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                intRow = GetCartonCounts(scConnection);
                scConnection.Close();
            }

            return intRow;
        }
        /// <summary>
        /// Reads from the first matching row into OrdersDetailCartonCount and
        /// OrdersDetailCartonPicked, and leaves both unchanged when no row matches. ISNULL turns
        /// database nulls into 0 so GetInt32 does not fail on DBNull.
        /// </summary>
        public int GetCartonCounts(SqlConnection scConnection)
        {
            int intRow = 0;

            using (SqlCommand scCommand = new SqlCommand("SELECT ISNULL(OrdersDetailCartonCount, 0) AS OrdersDetailCartonCount, ISNULL(OrdersDetailCartonPicked, 0) AS OrdersDetailCartonPicked FROM [OrdersDetails] WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;", scConnection))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = ProductID;

                using (SqlDataReader scReader = scCommand.ExecuteReader())
                {
                    if (scReader.Read())
                    {
                        OrdersDetailCartonCount = scReader.GetInt32(0);
                        OrdersDetailCartonPicked = scReader.GetInt32(1);
                    }
                }

            }

            return intRow;
        }
        /// <summary>
        /// Writes only the two carton columns on a connection of its own, separate from any caller
        /// transaction, and returns the number of rows affected.
        /// </summary>
        public int UpdateCartonCounts(string strConnection)
        {
            int intRow = 0;
            string strQuery = "UPDATE [OrdersDetails] SET OrdersDetailCartonCount = @OrdersDetailCartonCount, OrdersDetailCartonPicked = @OrdersDetailCartonPicked WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID;";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = OrderID;
                    scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = ProductID;
                    scCommand.Parameters.Add("@OrdersDetailCartonCount", SqlDbType.Int).Value = OrdersDetailCartonCount;
                    scCommand.Parameters.Add("@OrdersDetailCartonPicked", SqlDbType.Int).Value = OrdersDetailCartonPicked;
                    intRow = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intRow;
        }
        public void LoadCredit(string strKey)
        {
            int intIndex = OrderItemNote.IndexOf(strKey);

            if (intIndex > -1)
            {
                intIndex += strKey.Length;
            }
        }

        #endregion
    }
}
