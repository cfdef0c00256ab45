/*
 * Marks each carton on a pallet as sold for a sales order, and carries the same counts into the
 * order records. A carton is included only if it is not yet sold and its product code is on the
 * order. The file also holds small ADO helpers and barcode-to-transaction lookups. PickPallet
 * reads the matching cartons through GetDataTable and adds each one's quantity and weight to the
 * in-memory order line. It writes the pallet number into that line's note using the note-parsing
 * helpers, and gathers every change into four DataTables. Those tables go to
 * SqlBulkOperations.BulkUpdate: transactions and pallet details over the PCS connection, then
 * order lines and the order over the SMS connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class SQLHelper
    {
        /// <summary>
        /// Holds one carton's product code, weight, pieces, quantity and transaction id;
        /// TransactionID starts at -1 until the constructor sets it.
        /// </summary>
        class PalletDetail
        {
            public string ProductCode { get; set; } = string.Empty;
            public decimal Weight { get; set; }
            public decimal Pieces { get; set; }
            public decimal Qty { get; set; }
            public long TransactionID { get; set; } = -1;

            public PalletDetail(string strCode, decimal decWgt, decimal decPieces, decimal decQty, long lngTransactionID)
            {
                ProductCode = strCode; Weight = decWgt; Pieces = decPieces; Qty = decQty; TransactionID = lngTransactionID;
            }
        }

        /// <summary>
        /// Returns false without writing anything when the query finds no matching unsold cartons
        /// on the pallet; otherwise mutates soOrder and the matching items of ocOrderDetails in
        /// place, bulk-updates four tables and returns true. Any exception is rethrown, and
        /// in-memory changes made before it stay in place.
        /// </summary>
        public static bool PickPallet(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, long lngPalletID, SMSOrder soOrder , ObservableRangeCollection<SMSOrderDetail> ocOrderDetails , List<xAbbreviatedType> lstAbbreviatedTypes , long lngSoldStateID)
        {
            string strProductCode;
            int intIndex;

            try
            {

                // strCustomer becomes each sold transaction's note, while the bare company name
                // goes into its customer field.
                string strCustomer = "Order No: " + soOrder.OrderID.ToString() + " / Customer: " + soOrder.CompanyName;
                string strCompanyCode = soOrder.CompanyName;

                intIndex = -1;
                strProductCode = string.Empty;
                decimal decItemCount = 0, decItemPieces = 0, decItemWeight = 0;
                long lngTransactionID = -1;
                string strPalletNo = lngPalletID.ToString();

                // Order lines touched by this pallet, one entry per OrderID and ProductID pair,
                // later turned into rows of dtOrdersDetailsToUpdate.
                List<SMSOrderDetail> lstToUpdate = new List<SMSOrderDetail>();

                //Build Tables
                DataTable dtTransactionsToUpdate = new DataTable("TRANSACTION");
                // Each table is filled row by row below and handed to BulkUpdate with its key
                // columns; fldTransactionID is the key for this one.
                dtTransactionsToUpdate.Columns.Add("fldTransactionID");
                dtTransactionsToUpdate.Columns.Add("fldTransactionSold");
                dtTransactionsToUpdate.Columns.Add("fldTransactionCustomer");
                dtTransactionsToUpdate.Columns.Add("fldTrasnactionNote");
                dtTransactionsToUpdate.Columns.Add("fldTransactionStateID");

                // Keyed on fldPalletID plus fldTransactionID when bulk-updated, so each row
                // targets one carton of this pallet.
                DataTable dtPalletDetailsToUpdate = new DataTable("PalletDetails");
                dtPalletDetailsToUpdate.Columns.Add("fldPalletID");
                dtPalletDetailsToUpdate.Columns.Add("fldTransactionID");
                dtPalletDetailsToUpdate.Columns.Add("fldPalletCartonSold");

                // Keyed on OrderID plus ProductID and written through the SMS connection rather
                // than the PCS one.
                DataTable dtOrdersDetailsToUpdate = new DataTable("OrdersDetails");
                dtOrdersDetailsToUpdate.Columns.Add("OrderID");
                dtOrdersDetailsToUpdate.Columns.Add("ProductID");
                dtOrdersDetailsToUpdate.Columns.Add("OrderItemWeight");
                dtOrdersDetailsToUpdate.Columns.Add("OrderItemQuantity");
                dtOrdersDetailsToUpdate.Columns.Add("OrderItemNote");
                dtOrdersDetailsToUpdate.Columns.Add("OrdersDetailCartonCount");
                dtOrdersDetailsToUpdate.Columns.Add("OrdersDetailCartonPicked");

                // Receives a single row for soOrder, added only after all cartons have been
                // counted.
                DataTable dtOrdersToUpdate = new DataTable("Orders");
                dtOrdersToUpdate.Columns.Add("OrderID");
                dtOrdersToUpdate.Columns.Add("OrderCartonCount");
                dtOrdersToUpdate.Columns.Add("OrderPalletCount");
                dtOrdersToUpdate.Columns.Add("OrderNote");

                // @PalletID is always the first parameter; the code parameters follow in the order
                // the loop below produces them.
                List<SqlParameter> lstParams = new List<SqlParameter> { new SqlParameter("@PalletID", lngPalletID) };
                List<string> lstCodeParams = new List<string>();

                // Each order line yields its own ProductCode followed by all its
                // ProductReplacementCodes, so a line with code A and replacements B and C gives A,
                // B, C as parameters 0 to 2; a null code is sent as an empty string.
                foreach (string strCode in ocOrderDetails.Cast<SMSOrderDetail>().SelectMany(soOrderDetail => new[] { soOrderDetail.ProductCode }.Concat(soOrderDetail.ProductReplacementCodes)))
                {
                    string strParamName = "@ProductCode" + lstCodeParams.Count;
                    lstCodeParams.Add(strParamName);
                    lstParams.Add(new SqlParameter(strParamName, strCode ?? string.Empty));
                }

                // Each ordered product code and replacement code becomes its own parameter (@ProductCode0,
                // @ProductCode1, ...), so scanned codes never enter the SQL text. With no order
                // lines the IN list falls back to '' so the statement stays valid and should
                // return no rows. Only cartons on this pallet not yet marked sold are returned.
                string strSql = "SELECT t.[fldTransactionID], t.[fldProductCode], t.[fldTransactionPieces], t.[fldTransactionNetWeight] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 AND t.[fldProductCode] IN (" + (lstCodeParams.Count > 0 ? string.Join(",", lstCodeParams) : "''") + ");";

                // Runs on the PCS connection; each row carries transaction id, product code,
                // pieces and net weight.
                DataTable dtCartons = GetDataTable(scConnectionPCS, strSql, lstParams.ToArray());

                // Nothing matched, so neither the order nor the pallet counters change and no bulk
                // update runs.
                if (dtCartons.Rows.Count < 1)
                {
                    return false;
                }

                foreach (DataRow dr in dtCartons.Rows)
                {
                    strProductCode = dr["fldProductCode"].ToString();
                    // decItemCount starts at 1 per carton and becomes the piece count for lines
                    // typed PCS.
                    decItemCount = 1;
                    decItemPieces = Converters.ConvertToDecimal(dr["fldTransactionPieces"].ToString());
                    // The carton's net weight goes into decItemWeight, which is later added to
                    // OrderItemWeight.
                    decItemWeight = Converters.ConvertToDecimal(dr["fldTransactionNetWeight"].ToString());
                    lngTransactionID = Converters.ConvertToLong(dr["fldTransactionID"].ToString());
                    // The first order line whose own code or replacement list contains the
                    // carton's code wins, so a code present on two lines is booked to the earlier
                    // one; with no match FirstOrDefault gives null and the carton is skipped by
                    // the check below.
                    intIndex = ocOrderDetails.IndexOf(ocOrderDetails.Where(i => i.ProductCode.Equals(strProductCode) || i.ProductReplacementCodes.Contains(strProductCode)).FirstOrDefault());

                    if (intIndex > -1)
                    {
                        // CheckExistsInNote strips any S prefix when reading the note, so a pallet
                        // already written as 12 or S12 is not appended again when several cartons
                        // of this pallet map to the same line.
                        if (!(CheckExistsInNote("PALLET NO", ocOrderDetails[intIndex].OrderItemNote, strPalletNo)))
                        {
                            string strNotePalletNo = strPalletNo;
                            // A carton picked through a replacement code is recorded as S plus the
                            // pallet number, e.g. pallet 12 becomes S12.
                            if (ocOrderDetails[intIndex].ProductReplacementCodes.Contains(strProductCode))
                            {
                                strNotePalletNo = "S" + strPalletNo;
                            }
                            // The key passed here includes the colon, while CheckExistsInNote
                            // above uses it without; AppendNote inserts into an existing PALLET
                            // NO: list or adds the key at the end.
                            ocOrderDetails[intIndex].OrderItemNote = AppendNote("PALLET NO:", ocOrderDetails[intIndex].OrderItemNote, strNotePalletNo);
                            // Changed and SetDescription run only when the note was actually
                            // extended.
                            ocOrderDetails[intIndex].Changed();
                            ocOrderDetails[intIndex].SetDescription();
                        }

                        // Example: a PCS line and a carton of 12 pieces make decItemCount 1 × 12 =
                        // 12; a CTN or KG line, or a carton with 0 pieces, keeps it at 1.
                        if ((ReturnItemType(ocOrderDetails[intIndex], lstAbbreviatedTypes) == "PCS") && (decItemPieces > 0))
                        {
                            decItemCount = decItemCount * decItemPieces;
                        }

                        // decItemCount feeds the quantity and, truncated to int, both carton
                        // counters and the order's carton count, so the 12-piece PCS carton above
                        // adds 12 to each of them while its weight is added unchanged.
                        ocOrderDetails[intIndex].OrderItemQuantity += decItemCount;
                        ocOrderDetails[intIndex].OrderItemWeight += decItemWeight;
                        ocOrderDetails[intIndex].OrdersDetailCartonCount += (int)decItemCount;
                        ocOrderDetails[intIndex].OrdersDetailCartonPicked += (int)decItemCount;

                        soOrder.OrderCartonCount += (int)decItemCount;

                        // One TRANSACTION row per carton marks it sold and stamps the company
                        // name, the order note text and the given sold state.
                        DataRow xdrTransaction = dtTransactionsToUpdate.NewRow();

                        xdrTransaction["fldTransactionID"] = lngTransactionID;
                        xdrTransaction["fldTransactionSold"] = true;
                        xdrTransaction["fldTransactionCustomer"] = strCompanyCode;
                        xdrTransaction["fldTrasnactionNote"] = strCustomer;
                        xdrTransaction["fldTransactionStateID"] = lngSoldStateID;

                        dtTransactionsToUpdate.Rows.Add(xdrTransaction);

                        // The matching PalletDetails row flags the same carton as sold on this
                        // pallet.
                        DataRow drDetails = dtPalletDetailsToUpdate.NewRow();

                        drDetails["fldPalletID"] = lngPalletID;
                        drDetails["fldTransactionID"] = lngTransactionID;
                        drDetails["fldPalletCartonSold"] = true;

                        dtPalletDetailsToUpdate.Rows.Add(drDetails);

                        // lstToUpdate holds references to the live order-line objects, so whether
                        // the entry is added or replaced it ends up showing totals after every
                        // carton; this keeps one row per line even when many cartons hit it.
                        int intIndexForUpdate = lstToUpdate.IndexOf(lstToUpdate.Where(o => o.OrderID == ocOrderDetails[intIndex].OrderID && o.ProductID == ocOrderDetails[intIndex].ProductID).FirstOrDefault());

                        if (intIndexForUpdate < 0)
                        {
                            lstToUpdate.Add(ocOrderDetails[intIndex]);
                        }
                        else
                        {
                            lstToUpdate[intIndexForUpdate] = ocOrderDetails[intIndex];
                        }
                    }
                }

                // The pallet counts once per call, however many cartons or lines it touched.
                soOrder.OrderPalletCount += 1;

                // Each touched line is written with its full accumulated values, not just this
                // pallet's increments.
                foreach (SMSOrderDetail soOrderDetailForUpdate in lstToUpdate)
                {
                    DataRow xdrOrderDetails = dtOrdersDetailsToUpdate.NewRow();

                    xdrOrderDetails["OrderID"] = soOrderDetailForUpdate.OrderID;
                    xdrOrderDetails["ProductID"] = soOrderDetailForUpdate.ProductID;
                    xdrOrderDetails["OrderItemWeight"] = soOrderDetailForUpdate.OrderItemWeight;
                    xdrOrderDetails["OrderItemQuantity"] = soOrderDetailForUpdate.OrderItemQuantity;
                    xdrOrderDetails["OrderItemNote"] = soOrderDetailForUpdate.OrderItemNote;
                    xdrOrderDetails["OrdersDetailCartonCount"] = soOrderDetailForUpdate.OrdersDetailCartonCount;
                    xdrOrderDetails["OrdersDetailCartonPicked"] = soOrderDetailForUpdate.OrdersDetailCartonPicked;

                    dtOrdersDetailsToUpdate.Rows.Add(xdrOrderDetails);
                }

                DataRow xdrOrder = dtOrdersToUpdate.NewRow();

                xdrOrder["OrderID"] = soOrder.OrderID;
                xdrOrder["OrderCartonCount"] = soOrder.OrderCartonCount;
                xdrOrder["OrderPalletCount"] = soOrder.OrderPalletCount;
                xdrOrder["OrderNote"] = soOrder.OrderNote;

                dtOrdersToUpdate.Rows.Add(xdrOrder);

                // PCS tables are written before the SMS ones, each call on the connection it is
                // given.
                SqlBulkOperations.BulkUpdate(scConnectionPCS, "TRANSACTION", new String[] { "fldTransactionID" }, dtTransactionsToUpdate);
                SqlBulkOperations.BulkUpdate(scConnectionPCS, "PalletDetails", new String[] { "fldPalletID", "fldTransactionID" }, dtPalletDetailsToUpdate);

                SqlBulkOperations.BulkUpdate(scConnectionSMS, "OrdersDetails", new String[] { "OrderID", "ProductID" }, dtOrdersDetailsToUpdate);
                SqlBulkOperations.BulkUpdate(scConnectionSMS, "Orders", new String[] { "OrderID" }, dtOrdersToUpdate);

            }
            catch (Exception oException)
            {
                throw oException;
            }

            return true;
        }

        //
        // Summary:
        //     Executes an SQL statement for Read purpose and return as a data table.
        public static DataTable GetDataTable(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            // Parameters are added as passed; the adapter fills dtReturn with whatever columns the
            // query returns, leaving it without rows when nothing matches.
            DataTable dtReturn = new DataTable();

            using (SqlCommand cmd = new SqlCommand(strSql, scConnection))
            {
                cmd.Parameters.AddRange(arrParams);

                using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                {
                    da.Fill(dtReturn);
                }
            }

            return dtReturn;
        }

        /// <summary>
        /// Returns the first column of the first row cast to T; any exception, including a failed
        /// cast of a null or differently typed result, is caught and default(T) is returned, so a
        /// default value can also mean an error.
        /// </summary>
        public static T GetResult<T>(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            T tReturn = default(T);

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSql, scConnection))
                {
                    cmd.Parameters.AddRange(arrParams);
                    tReturn = (T)cmd.ExecuteScalar();
                }
            }
            catch (Exception)
            {

            }

            return tReturn;
        }

        //
        // Summary:
        //     Executes an SQL statement for INSERT, UPDATE or DELETE.
        public static int Query(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            // Returns the count from ExecuteNonQuery; unlike GetResult, exceptions reach the
            // caller.
            int intSuccess = 0;

            using (SqlCommand cmd = new SqlCommand(strSql, scConnection))
            {
                cmd.Parameters.AddRange(arrParams);
                intSuccess = cmd.ExecuteNonQuery();
            }

            return intSuccess;
        }

        //
        // Summary:
        //     Executes an SQL statement for INSERT, UPDATE or DELETE.
        public static async Task<int> QueryAsync(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            // Same as Query but awaits the non-query; the command is disposed once the await
            // completes.
            int intSuccess = 0;

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(arrParams);
                intSuccess = await scCommand.ExecuteNonQueryAsync();
            }

            return intSuccess;
        }

        /// <summary>
        /// Maps an order line's unit type to KG, CTN or PCS. The type is uppercased and looked up
        /// in lstAbbreviatedTypes by full or abbreviated string; a non-blank AbbreviatedType from
        /// that entry replaces it. Example: "Kilo" becomes KILO and maps to KG; an unmatched "each"
        /// gives PCS if the product is pieces-dependent, else CTN.
        /// </summary>
        private static string ReturnItemType(SMSOrderDetail soOrderDetail, List<xAbbreviatedType> lstAbbreviatedTypes)
        {
            string strType = soOrderDetail.OrderItemType.ToUpper();
            xAbbreviatedType xatType = lstAbbreviatedTypes.FirstOrDefault(c => c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);

            if (xatType != null && !string.IsNullOrWhiteSpace(xatType.AbbreviatedType))
            {
                strType = xatType.AbbreviatedType;
            }

            // A mapped AbbreviatedType is compared as stored, without being uppercased again.
            switch (strType)
            {
                case "KG":
                case "KILO":
                    return "KG";
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    return "CTN";
            }
            if (soOrderDetail.ProductPiecesDependant)
                return "PCS";

            return "CTN";
        }

        /// <summary>
        /// Reads the comma-separated numbers after "strKey:" or "strKeyS:" in a note, cutting at
        /// the other key if it starts later. Example for key PALLET NO and note "SERIAL NO: 5
        /// PALLET NO: 12, S15": the match is at 13, SERIAL NO lies earlier so nothing is cut,
        /// Substring gives "PALLET NO: 12, S15", and removing the key, every S and the colons
        /// leaves "12, 15", giving 12 and 15.
        /// </summary>
        private static List<long> ReturnSerialNumbers(string strKey, string strNote)
        {
            List<long> lstNumbers = new List<long>();
            string str = strNote.Trim();
            int index = str.IndexOf(strKey + ":");

            // The plural form, e.g. PALLET NOS:, is tried only when the singular key with colon is
            // absent.
            if (index < 0)
                index = str.IndexOf(strKey + "S:");

            if (index < 0)
                return lstNumbers;

            if (strKey == "SERIAL NO")
            {
                int indexOtherKey = str.IndexOf("PALLET NO");

                // Cutting at the later key keeps its numbers out of this list; a key appearing
                // before index is left in place.
                if (indexOtherKey > index)
                {
                    str = str.Remove(indexOtherKey);
                }
            }
            else
            {
                int indexOtherKey = str.IndexOf("SERIAL NO");

                if (indexOtherKey > index)
                {
                    str = str.Remove(indexOtherKey);
                }
            }

            str = str.Substring(index);
            str = str.Trim().Replace(strKey, "");
            // Every S in the remaining text is removed, which also turns replacement entries like
            // S15 into 15.
            str = str.Trim().Replace("S", "");
            str = str.Trim().Replace(":", "");
            str = str.Trim();


            foreach (string s in str.Split(','))
            {
                long lngNumber = Converters.ConvertToLong(s.Trim());

                // When the whole piece converts to a negative value, only its first
                // space-separated word is converted, and it is kept if it is 0 or more.
                if (lngNumber < 0)
                {
                    string[] words = s.Trim().Split(' ');

                    if (words.Length > 0)
                    {
                        lngNumber = Converters.ConvertToLong(words[0]);

                        if (lngNumber > -1)
                        {
                            lstNumbers.Add(lngNumber);
                        }
                    }
                }
                else
                {
                    lstNumbers.Add(lngNumber);
                }
            }

            return lstNumbers;
        }

        /// <summary>
        /// True when strSerialNo, converted to a number, is among those listed under strKey;
        /// because S prefixes are stripped, 12 matches both 12 and S12.
        /// </summary>
        private static bool CheckExistsInNote(string strKey, string strNote, string strSerialNo)
        {
            return ReturnSerialNumbers(strKey, strNote).Contains(Converters.ConvertToLong(strSerialNo));
        }

        /// <summary>
        /// With the key present, inserts strValue plus ", " one character past the key, so note
        /// "PALLET NO: 12" with key "PALLET NO:" (length 10) gets "15, " at index 11, giving
        /// "PALLET NO: 15, 12". Otherwise appends " PALLET NO: 15" to a non-empty note, or "PALLET
        /// NO: 15" to an empty one.
        /// </summary>
        private static string AppendNote(string strKey, string strOrderNote, string strValue)
        {
            string strNote = strOrderNote;

            int intIndex = strNote.IndexOf(strKey) + (strKey.Length + 1);

            if (strNote.Contains(strKey))
                return strNote.Insert(intIndex, strValue + ", ");

            if (strNote.Length > 0)
                return strNote + " " + strKey + " " + strValue;

            return strNote + strKey + " " + strValue;
        }

        #region Load Transactions


        /// <summary>
        /// Resolves the id through App.Database with all barcode parts and dates, then loads the
        /// transaction from the server; a negative id returns null without a server call.
        /// </summary>
        public static async Task<Transaction> LookupTransaction(SqlConnection scConnection, string strFullBarcode, string strCode, string strExternal, long lngSerialNo, DateTime? dteProduction = null, DateTime? dteUsedBy = null)
        {
            long lngTransactionID = App.Database.GetTransactionID(strFullBarcode, strCode, strExternal, lngSerialNo, dteProduction, dteUsedBy);

            if (lngTransactionID > -1)
            {
                return await DBSQLTransaction.GetTransactionBySerialAsync(scConnection, lngTransactionID);
            }

            return null;
        }

        /// <summary>
        /// Returns the App.Database id when it is 0 or more, else the TransactionID of the object
        /// FindTransactionObject finds, else the negative local result.
        /// </summary>
        public static long LookupTransactionID(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbBarcode)
        {
            long lngTransactionID;
            DateTime? dteProductionDate = null;
            DateTime now = DateTime.Now;
            // The packed date wins over the production date; only its day is kept and the time
            // comes from DateTime.Now, e.g. a packed date of the 3rd with the clock at 14:05:09
            // gives the 3rd at 14:05:09. With neither date, null is passed.
            if (pbBarcode.PackedDate != null)
                dteProductionDate = new DateTime(pbBarcode.PackedDate.Value.Year, pbBarcode.PackedDate.Value.Month, pbBarcode.PackedDate.Value.Day, now.Hour, now.Minute, now.Second);
            else if (pbBarcode.ProductionDate != null)
                dteProductionDate = new DateTime(pbBarcode.ProductionDate.Value.Year, pbBarcode.ProductionDate.Value.Month, pbBarcode.ProductionDate.Value.Day, now.Hour, now.Minute, now.Second);

            lngTransactionID = App.Database.GetTransactionID(pbBarcode.FullBarcode, pbBarcode.ProductCode, pbBarcode.ProductExternalSerialNo, pbBarcode.SerialNo,
                                                             dteProductionDate, pbBarcode.UseBy);

            if (lngTransactionID < 0)
            {
                var transObj = DBSQLTransaction.FindTransactionObject(scConnection, stTransaction, pbBarcode);
                if (transObj != null) lngTransactionID = transObj.TransactionID;
            }

            return lngTransactionID;
        }

        /// <summary>
        /// Same date handling as LookupTransactionID but returns the whole object: App.Database
        /// first, then whatever FindTransactionObject returns within stTransaction.
        /// </summary>
        public static Transaction LookupTransaction(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbBarcode)
        {
            Transaction transObj;
            DateTime? dteProductionDate = null;
            DateTime now = DateTime.Now;
            if (pbBarcode.PackedDate != null)
                dteProductionDate = new DateTime(pbBarcode.PackedDate.Value.Year, pbBarcode.PackedDate.Value.Month, pbBarcode.PackedDate.Value.Day, now.Hour, now.Minute, now.Second);
            else if (pbBarcode.ProductionDate != null)
                dteProductionDate = new DateTime(pbBarcode.ProductionDate.Value.Year, pbBarcode.ProductionDate.Value.Month, pbBarcode.ProductionDate.Value.Day, now.Hour, now.Minute, now.Second);

            transObj = App.Database.GetTransaction(pbBarcode.FullBarcode, pbBarcode.ProductCode, pbBarcode.ProductExternalSerialNo, pbBarcode.SerialNo,
                                                   dteProductionDate, pbBarcode.UseBy);
            if (transObj == null)
                transObj = DBSQLTransaction.FindTransactionObject(scConnection, stTransaction, pbBarcode);

            return transObj;
        }

        /// <summary>
        /// Only the server fallback is awaited; the App.Database lookup still runs synchronously
        /// before it.
        /// </summary>
        public static async Task<Transaction> LookupTransactionAsync(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbBarcode)
        {
            Transaction transObj;
            DateTime? dteProductionDate = null;
            DateTime now = DateTime.Now;
            if (pbBarcode.PackedDate != null)
                dteProductionDate = new DateTime(pbBarcode.PackedDate.Value.Year, pbBarcode.PackedDate.Value.Month, pbBarcode.PackedDate.Value.Day, now.Hour, now.Minute, now.Second);
            else if (pbBarcode.ProductionDate != null)
                dteProductionDate = new DateTime(pbBarcode.ProductionDate.Value.Year, pbBarcode.ProductionDate.Value.Month, pbBarcode.ProductionDate.Value.Day, now.Hour, now.Minute, now.Second);

            transObj = App.Database.GetTransaction(pbBarcode.FullBarcode, pbBarcode.ProductCode, pbBarcode.ProductExternalSerialNo, pbBarcode.SerialNo,
                                                   dteProductionDate, pbBarcode.UseBy);

            if (transObj == null)
                transObj = await DBSQLTransaction.FindTransactionObjectAsync(scConnection, stTransaction, pbBarcode);

            return transObj;
        }

        #endregion
    }
}
