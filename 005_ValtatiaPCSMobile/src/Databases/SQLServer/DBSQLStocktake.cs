/*
 * Builds stocktake rows from scanned details and writes them into the STOCKTAKE table of a SQL
 * Server database, and also checks, deletes and commits rows already stored there. The bulk
 * methods turn a list of StocktakeDetail items into an in-memory DataTable, one row per item, then
 * give the whole table to a bulk copier. That copier runs on the caller's connection and
 * transaction, so the caller decides when the work is committed or rolled back. The plain pair of
 * bulk methods writes each scan with fixed placeholder values. The Full pair parses each original
 * barcode, looks up product type, species, stock levels and traceable transactions, and records a
 * lookup failure as a note on that row instead of failing the upload. InsertStocktake writes one
 * row through the caller's transaction, while the check, delete and commit methods each open and
 * close their own connection from a connection string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.ViewModels;
using ProductBarcodeEntity = Valtatia.PCS.Mobile.Models.ProductBarcodeEntity;
using SqlRowsCopiedEventHandler = System.Data.SqlClient.SqlRowsCopiedEventHandler;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Has only static methods and keeps no state. Each call depends only on its arguments, plus
    /// App.Database and DBSQLProduct.GetLevels in the Full uploads.
    /// </summary>
    public class DBSQLStocktake
    {
        #region Methods
        /// <summary>
        /// Uploads the scans without parsing any barcode. Each detail becomes one row with empty
        /// description, package, code and grade, a weight of 1 and an EAN of 1; only quantity,
        /// scanned barcode, entered date, location and original barcode come from the input. The
        /// caller gets progress in two stages: phHandler is called once per row while the table is
        /// built, and intNotifyAfter and ehHandler are passed to the bulk copier for the server
        /// copy. An empty list still creates the copier and writes an empty table.
        /// </summary>
        public static async System.Threading.Tasks.Task InsertStocktakeBulk(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake objStocktake, List<StocktakeDetail> lstStocktakeDetails, int intNotifyAfter, SqlRowsCopiedEventHandler ehHandler, StocktakePageModel.ProgressHandler phHandler)
        {
            // Every row of this upload gets this same weight because nothing is parsed here. The
            // Full methods start from the same value but may replace it per row.
            decimal decWeight = 1;

            // The table is disposed when the method ends, after the awaited bulk write. The
            // progress handler receives it while it is still being filled, so the handler must not
            // keep it for later use.
            using (DataTable dtInsert = new DataTable())
            {
                // Each of these names is repeated in the mapping list below. A column renamed or
                // added here must be changed there as well, or its data will not reach the
                // matching STOCKTAKE column.
                dtInsert.Columns.Add("fldStockTakeProductDescription", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductPackage", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductWeight", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductQty", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductBarCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeGrade", typeof(string));
                dtInsert.Columns.Add("fldStockTakeBBD", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeEAN", typeof(long));
                dtInsert.Columns.Add("fldStockTakeDate", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtInsert.Columns.Add("StockTakeScannedCode", typeof(string));

                // Rows are built in list order. Duplicate details produce duplicate rows, because
                // nothing here merges equal barcodes.
                foreach (StocktakeDetail sdDetail in lstStocktakeDetails)
                {
                    DataRow drRow = dtInsert.NewRow();

                    drRow["fldStockTakeProductDescription"] = string.Empty;
                    drRow["fldStockTakeProductPackage"] = string.Empty;
                    drRow["fldStockTakeProductWeight"] = decWeight;
                    // The quantity goes through an explicit cast to int, so the column only ever
                    // holds whole numbers whatever type Qty has.
                    drRow["fldStockTakeProductQty"] = (int)sdDetail.Qty;
                    drRow["fldStockTakeProductCode"] = string.Empty;
                    drRow["fldStockTakeProductBarCode"] = sdDetail.BarcodeScanned;
                    drRow["fldStockTakeGrade"] = string.Empty;
                    // The detail's entered date goes into the BBD column. The stocktake date
                    // column gets the local clock at the moment each row is built, so rows from
                    // one upload can differ by the time the table took to build.
                    drRow["fldStockTakeBBD"] = sdDetail.DateEntered;
                    drRow["fldStockTakeEAN"] = 1;
                    drRow["fldStockTakeDate"] = DateTime.Now;
                    drRow["fldStockTakeLocationID"] = objStocktake.StocktakeLocationID;

                    // A missing original barcode is stored as a database null rather than an empty
                    // string, so "no original code" stays distinguishable from an empty code.
                    if (sdDetail.OriginalBarcode != null)
                    {
                        drRow["StockTakeScannedCode"] = sdDetail.OriginalBarcode;
                    }
                    else
                    {
                        drRow["StockTakeScannedCode"] = DBNull.Value;
                    }

                    dtInsert.Rows.Add(drRow);

                    // Progress is reported after the row is added, so the first argument counts
                    // the rows built so far. With ten details the handler sees 1 of 10, then 2 of
                    // 10, up to 10 of 10. An empty list reports nothing.
                    phHandler(dtInsert, new StocktakePageModel.ProgressEventArgs(dtInsert.Rows.Count, lstStocktakeDetails.Count));

                    // Awaiting a one-millisecond delay after each row makes the loop give up its
                    // thread between rows, so other queued work, such as showing the progress, can
                    // run. It also adds at least a millisecond per row: 5000 details add at least
                    // five seconds before the copy even starts.
                    await System.Threading.Tasks.Task.Delay(1);
                }

                // The copier uses the caller's connection and transaction and also takes the
                // caller's notify interval and rows-copied handler. Progress during the server
                // copy therefore reaches ehHandler, after table-building progress has already
                // reached phHandler.
                using (SqlBulkCopy sbcInsert = new SqlBulkCopy(scConnection, stTransaction, intNotifyAfter, ehHandler))
                {
                    // The batch size of 1000 and the destination table are fixed here rather than
                    // taken from the caller.
                    sbcInsert.BatchSize = 1000;
                    sbcInsert.DestinationTableName = "STOCKTAKE";

                    // Each mapping pairs a DataTable column with the STOCKTAKE column of the same
                    // name. Every string must match both the table built above and the server
                    // table.
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductDescription", "fldStockTakeProductDescription");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPackage", "fldStockTakeProductPackage");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeight", "fldStockTakeProductWeight");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQty", "fldStockTakeProductQty");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductCode", "fldStockTakeProductCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductBarCode", "fldStockTakeProductBarCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeGrade", "fldStockTakeGrade");
                    sbcInsert.ColumnMappings.Add("fldStockTakeBBD", "fldStockTakeBBD");
                    sbcInsert.ColumnMappings.Add("fldStockTakeEAN", "fldStockTakeEAN");
                    sbcInsert.ColumnMappings.Add("fldStockTakeDate", "fldStockTakeDate");
                    sbcInsert.ColumnMappings.Add("fldStockTakeLocationID", "fldStockTakeLocationID");
                    sbcInsert.ColumnMappings.Add("StockTakeScannedCode", "StockTakeScannedCode");

                    // The write is awaited inside both using blocks, so the copier and the table
                    // stay alive until it finishes. A server error propagates to the caller, who
                    // owns the transaction and must roll it back.
                    await sbcInsert.WriteToServerAsync(dtInsert);
                }
            }
        }

        /// <summary>
        /// Builds the same rows as the progress overload above, but without progress callbacks or
        /// per-row delays. It writes them with a copier created from only the connection and
        /// transaction.
        /// </summary>
        public static async System.Threading.Tasks.Task InsertStocktakeBulk(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake objStocktake, List<StocktakeDetail> lstStocktakeDetails)
        {
            decimal decWeight = 1;

            using (DataTable dtInsert = new DataTable())
            {
                dtInsert.Columns.Add("fldStockTakeProductDescription", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductPackage", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductWeight", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductQty", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductBarCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeGrade", typeof(string));
                dtInsert.Columns.Add("fldStockTakeBBD", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeEAN", typeof(long));
                dtInsert.Columns.Add("fldStockTakeDate", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtInsert.Columns.Add("StockTakeScannedCode", typeof(string));

                // This loop awaits nothing, so the whole table is built in one uninterrupted pass
                // on the caller's thread.
                foreach (StocktakeDetail sdDetail in lstStocktakeDetails)
                {
                    DataRow drRow = dtInsert.NewRow();

                    drRow["fldStockTakeProductDescription"] = string.Empty;
                    drRow["fldStockTakeProductPackage"] = string.Empty;
                    drRow["fldStockTakeProductWeight"] = decWeight;
                    // Same whole-number cast as the progress overload, so both overloads store
                    // identical quantities for the same detail.
                    drRow["fldStockTakeProductQty"] = (int)sdDetail.Qty;
                    drRow["fldStockTakeProductCode"] = string.Empty;
                    drRow["fldStockTakeProductBarCode"] = sdDetail.BarcodeScanned;
                    drRow["fldStockTakeGrade"] = string.Empty;
                    drRow["fldStockTakeBBD"] = sdDetail.DateEntered;
                    drRow["fldStockTakeEAN"] = 1;
                    // As above, the local clock at row-building time is stored, not the server's
                    // time.
                    drRow["fldStockTakeDate"] = DateTime.Now;
                    drRow["fldStockTakeLocationID"] = objStocktake.StocktakeLocationID;

                    if (sdDetail.OriginalBarcode != null)
                    {
                        drRow["StockTakeScannedCode"] = sdDetail.OriginalBarcode;
                    }
                    else
                    {
                        drRow["StockTakeScannedCode"] = DBNull.Value;
                    }

                    dtInsert.Rows.Add(drRow);
                }

                // No notify interval or rows-copied handler is given, so this overload reports no
                // copy progress at all.
                using (SqlBulkCopy sbcInsert = new SqlBulkCopy(scConnection, stTransaction))
                {
                    sbcInsert.BatchSize = 1000;
                    sbcInsert.DestinationTableName = "STOCKTAKE";

                    // These mappings repeat the progress overload's list. A column added to this
                    // table needs its own entry here.
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductDescription", "fldStockTakeProductDescription");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPackage", "fldStockTakeProductPackage");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeight", "fldStockTakeProductWeight");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQty", "fldStockTakeProductQty");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductCode", "fldStockTakeProductCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductBarCode", "fldStockTakeProductBarCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeGrade", "fldStockTakeGrade");
                    sbcInsert.ColumnMappings.Add("fldStockTakeBBD", "fldStockTakeBBD");
                    sbcInsert.ColumnMappings.Add("fldStockTakeEAN", "fldStockTakeEAN");
                    sbcInsert.ColumnMappings.Add("fldStockTakeDate", "fldStockTakeDate");
                    sbcInsert.ColumnMappings.Add("fldStockTakeLocationID", "fldStockTakeLocationID");
                    sbcInsert.ColumnMappings.Add("StockTakeScannedCode", "StockTakeScannedCode");

                    // This is the first await in the method, so everything before it runs
                    // synchronously before the returned task can be observed.
                    await sbcInsert.WriteToServerAsync(dtInsert);
                }
            }
        }

        /// <summary>
        /// Uploads the scans with enrichment. For each detail it parses the original barcode; if
        /// the result is a product barcode that is not a pallet, it fills in code, EAN,
        /// description, package, grade, price, product type, species and current stock levels. For
        /// traceable products it also takes the serial, quantity and weight from a matching
        /// transaction. A parsing or lookup failure is caught per row and written to StockTakeNote,
        /// so one bad barcode does not stop the upload. Progress reaches phHandler per row and
        /// ehHandler during the copy.
        /// </summary>
        public static async System.Threading.Tasks.Task FullInsertStocktakeBulk(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake objStocktake, List<StocktakeDetail> lstStocktakeDetails, int intNotifyAfter, SqlRowsCopiedEventHandler ehHandler, StocktakePageModel.ProgressHandler phHandler)
        {
            // Starting weight for every row. It stays 1 unless the barcode carries a net weight or
            // a found traceable transaction supplies one.
            decimal decWeight = 1;

            // Stock levels are read once per upload, through the caller's transaction, and keyed
            // by product code. Item1 is used as the current quantity and Item2 as the current
            // weight. Every row of the upload is checked against this one dictionary.
            Dictionary<string, Tuple<int, decimal>> dicLevels = DBSQLProduct.GetLevels(scConnection, stTransaction);

            using (DataTable dtInsert = new DataTable())
            {
                dtInsert.Columns.Add("fldStockTakeProductDescription", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductPackage", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductWeight", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductQty", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductBarCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeGrade", typeof(string));
                dtInsert.Columns.Add("fldStockTakeBBD", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeEAN", typeof(long));
                dtInsert.Columns.Add("fldStockTakeDate", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtInsert.Columns.Add("StockTakeScannedCode", typeof(string));
                // These last seven columns exist only in the Full uploads. StockTakeNote carries
                // the error text for rows whose barcode handling failed.
                dtInsert.Columns.Add("fldStockTakeSerial", typeof(long));
                dtInsert.Columns.Add("fldStockTakeProductPrice", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductType", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductSpecie", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductQtyCurrent", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductWeightCurrent", typeof(decimal));
                dtInsert.Columns.Add("StockTakeNote", typeof(string));

                foreach (StocktakeDetail sdDetail in lstStocktakeDetails)
                {
                    DataRow drRow = dtInsert.NewRow();

                    // These locals start at the plain upload's values, and the try block below
                    // replaces them only for a parsed, non-pallet barcode. An unparsed or pallet
                    // scan therefore gets the plain row, with the extra columns set to 0, empty
                    // text or null.
                    string strDescription = string.Empty;
                    string strPackage = string.Empty;
                    decimal decProductWeight = decWeight;
                    int intProductQty = (int)sdDetail.Qty;
                    string strProductCode = string.Empty;
                    string strProductBarCode = sdDetail.BarcodeScanned;
                    string strGrade = string.Empty;
                    DateTime? dtBBD = sdDetail.DateEntered;
                    long lngEAN = 1;
                    DateTime dtDate = DateTime.Now;
                    long lngStockTakeLocationID = objStocktake.StocktakeLocationID;
                    string strScannedCode = null;
                    long lngSerial = 0;
                    decimal decProductPrice = 0;
                    string strProductType = "";
                    string strSpecie = "";
                    int? intProductQtyCurrent = null;
                    decimal? decProductWeightCurrent = null;
                    string strStocktakeNote = null;

                    if (sdDetail.OriginalBarcode != null)
                    {
                        strScannedCode = sdDetail.OriginalBarcode;
                    }

                    // Everything that can fail for one detail sits inside this try. The catch
                    // blocks below turn a failure into a note on that row instead of aborting the
                    // loop and the bulk write.
                    try
                    {
                        // The original barcode is parsed, not BarcodeScanned. A null result leaves
                        // the row at its defaults without a note.
                        ProductBarcodeEntity pbBarcode = BarcodeHelper.ParseBarcode(sdDetail.OriginalBarcode, "", true);

                        // Pallet barcodes and unparsed codes skip all enrichment and keep the
                        // defaults.
                        if (pbBarcode != null
                            && !pbBarcode.IsPallet)
                        {
                            strProductCode = pbBarcode.ProductCode;
                            // ConvertToLong turns the barcode's EAN text into the long stored in
                            // the EAN column, replacing the default 1.
                            lngEAN = Converters.ConvertToLong(pbBarcode.ProductEANBarcode);
                            strDescription = pbBarcode.ProductDescription;
                            strPackage = pbBarcode.ProductPackage;
                            strGrade = pbBarcode.GradeCode;
                            // These lines write the same sources the defaults already used. The
                            // only change is that the date is read from the clock again, so date,
                            // barcode, location and scanned code do not depend on whether the
                            // barcode parsed.
                            dtBBD = sdDetail.DateEntered;
                            strProductBarCode = sdDetail.BarcodeScanned;
                            dtDate = DateTime.Now;
                            lngStockTakeLocationID = objStocktake.StocktakeLocationID;

                            if (sdDetail.OriginalBarcode != null)
                            {
                                strScannedCode = sdDetail.OriginalBarcode;
                            }

                            // Price stays 0 when the barcode carries none.
                            if (pbBarcode.ProductPrice.HasValue)
                            {
                                decProductPrice = pbBarcode.ProductPrice.Value;
                            }

                            // Product type and species descriptions come from the app's local
                            // database through App.Database. A missing entry leaves the empty
                            // default, while an exception from either lookup ends up in the note.
                            ProductType ptProductType = App.Database.GetProductType(pbBarcode.ProductTypeID);

                            if (ptProductType != null)
                            {
                                strProductType = ptProductType.ProductTypeDescription;
                            }

                            Specie spSpecie = App.Database.GetSpecie(pbBarcode.ProductSpeciesCode);

                            if (spSpecie != null)
                            {
                                strSpecie = spSpecie.fldSpecieDescription;
                            }

                            // Current levels are copied only when the product code is in the
                            // dictionary. Otherwise both current columns are written as database
                            // nulls below, so a null means no level was found, not zero stock.
                            if (dicLevels.ContainsKey(strProductCode))
                            {
                                intProductQtyCurrent = dicLevels[strProductCode].Item1;
                                decProductWeightCurrent = dicLevels[strProductCode].Item2;
                            }

                            // For a traceable product the matching transaction is looked up
                            // through the caller's connection and transaction. If one is found,
                            // its ID becomes the serial; if none is found, the serial stays 0.
                            if (pbBarcode.ProductTraceble)
                            {
                                Transaction transaction = await SQLHelper.LookupTransactionAsync(scConnection, stTransaction, pbBarcode);

                                if (transaction != null)
                                {
                                    lngSerial = transaction.TransactionID;

                                    // Quantity rule: a count on the barcode always wins. Otherwise
                                    // a pieces-dependent product with a found transaction uses the
                                    // transaction's pieces, and every other case keeps the detail
                                    // quantity. For example, a traceable, pieces-dependent barcode
                                    // with no count whose transaction has 12 pieces stores 12,
                                    // whatever quantity was scanned.
                                    if (pbBarcode.PiecesDependant)
                                    {
                                        if (pbBarcode.HasCount)
                                        {
                                            intProductQty = (int)pbBarcode.ProductQty;
                                        }
                                        else
                                        {
                                            intProductQty = transaction.TransactionPieces;
                                        }
                                    }
                                    else
                                    {
                                        if (pbBarcode.HasCount)
                                        {
                                            intProductQty = (int)pbBarcode.ProductQty;
                                        }
                                        else
                                        {
                                            intProductQty = (int)sdDetail.Qty;
                                        }
                                    }

                                    // Weight rule: a net weight on the barcode wins. A found
                                    // transaction supplies its net weight when the barcode has
                                    // none, and in every remaining case the weight stays at 1.
                                    if (pbBarcode.HasNetWeight)
                                    {
                                        decProductWeight = pbBarcode.ProductWeight;
                                    }
                                    else
                                    {
                                        decProductWeight = transaction.TransactionNetWeight;
                                    }
                                }
                                else
                                {
                                    // No transaction matched, so the serial stays 0 and quantity
                                    // and weight come from the barcode or the scan, exactly as for
                                    // a non-traceable product.
                                    if (pbBarcode.HasCount)
                                    {
                                        intProductQty = (int)pbBarcode.ProductQty;
                                    }
                                    else
                                    {
                                        intProductQty = (int)sdDetail.Qty;
                                    }

                                    if (pbBarcode.HasNetWeight)
                                    {
                                        decProductWeight = pbBarcode.ProductWeight;
                                    }
                                }
                            }
                            else
                            {
                                // Non-traceable products never query transactions, so their serial
                                // is always 0.
                                if (pbBarcode.HasCount)
                                {
                                    intProductQty = (int)pbBarcode.ProductQty;
                                }
                                else
                                {
                                    intProductQty = (int)sdDetail.Qty;
                                }

                                if (pbBarcode.HasNetWeight)
                                {
                                    decProductWeight = pbBarcode.ProductWeight;
                                }
                            }
                        }
                    }
                    catch (ProductNotFoundException pnfException)
                    {
                        // A product that cannot be found becomes a note starting "Upload error - "
                        // and the loop goes on. Values assigned before the exception, such as the
                        // product code or EAN, remain in the row.
                        strStocktakeNote = "Upload error - " + pnfException.Message;
                    }
                    catch (Exception ex)
                    {
                        // Any other exception is recorded the same way, so the note text alone
                        // does not show which catch handled it. Failures outside this try, such as
                        // in the row assignments or the bulk write, still propagate to the caller.
                        strStocktakeNote = "Upload error - " + ex.Message;
                    }

                    // Row values are assigned after the try, so a failed lookup still produces a
                    // row.
                    drRow["fldStockTakeProductDescription"] = strDescription;
                    drRow["fldStockTakeProductPackage"] = strPackage;
                    drRow["fldStockTakeProductWeight"] = decProductWeight;
                    drRow["fldStockTakeProductQty"] = intProductQty;
                    drRow["fldStockTakeProductCode"] = strProductCode;
                    drRow["fldStockTakeProductBarCode"] = strProductBarCode;
                    drRow["fldStockTakeGrade"] = strGrade;
                    drRow["fldStockTakeBBD"] = dtBBD;
                    drRow["fldStockTakeEAN"] = lngEAN;
                    drRow["fldStockTakeDate"] = dtDate;
                    drRow["fldStockTakeLocationID"] = lngStockTakeLocationID;
                    drRow["StockTakeScannedCode"] = strScannedCode;
                    drRow["fldStockTakeSerial"] = lngSerial;
                    drRow["fldStockTakeProductPrice"] = decProductPrice;
                    drRow["fldStockTakeProductType"] = strProductType;
                    drRow["fldStockTakeProductSpecie"] = strSpecie;

                    // An empty nullable is written as DBNull.Value explicitly, so the server
                    // receives a database null rather than a default number.
                    if (intProductQtyCurrent.HasValue)
                    {
                        drRow["fldStockTakeProductQtyCurrent"] = intProductQtyCurrent.Value;
                    }
                    else
                    {
                        drRow["fldStockTakeProductQtyCurrent"] = DBNull.Value;
                    }

                    if (decProductWeightCurrent.HasValue)
                    {
                        drRow["fldStockTakeProductWeightCurrent"] = decProductWeightCurrent.Value;
                    }
                    else
                    {
                        drRow["fldStockTakeProductWeightCurrent"] = DBNull.Value;
                    }

                    // The note is null for rows handled without error, so the failed rows are
                    // exactly those with a non-null StockTakeNote.
                    if (strStocktakeNote != null)
                    {
                        drRow["StockTakeNote"] = strStocktakeNote;
                    }
                    else
                    {
                        drRow["StockTakeNote"] = DBNull.Value;
                    }

                    dtInsert.Rows.Add(drRow);

                    // Progress is reported per row as in the first upload, but no delay is awaited
                    // here. The loop only awaits when a traceable product's transaction is looked
                    // up.
                    phHandler(dtInsert, new StocktakePageModel.ProgressEventArgs(dtInsert.Rows.Count, lstStocktakeDetails.Count));

                    strScannedCode = null;
                    strStocktakeNote = null;
                }

                // Same copier setup as the plain upload, with the seven extra columns mapped as
                // well.
                using (SqlBulkCopy sbcInsert = new SqlBulkCopy(scConnection, stTransaction, intNotifyAfter, ehHandler))
                {
                    sbcInsert.BatchSize = 1000;
                    sbcInsert.DestinationTableName = "STOCKTAKE";

                    sbcInsert.ColumnMappings.Add("fldStockTakeProductDescription", "fldStockTakeProductDescription");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPackage", "fldStockTakeProductPackage");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeight", "fldStockTakeProductWeight");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQty", "fldStockTakeProductQty");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductCode", "fldStockTakeProductCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductBarCode", "fldStockTakeProductBarCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeGrade", "fldStockTakeGrade");
                    sbcInsert.ColumnMappings.Add("fldStockTakeBBD", "fldStockTakeBBD");
                    sbcInsert.ColumnMappings.Add("fldStockTakeEAN", "fldStockTakeEAN");
                    sbcInsert.ColumnMappings.Add("fldStockTakeDate", "fldStockTakeDate");
                    sbcInsert.ColumnMappings.Add("fldStockTakeLocationID", "fldStockTakeLocationID");
                    sbcInsert.ColumnMappings.Add("StockTakeScannedCode", "StockTakeScannedCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeSerial", "fldStockTakeSerial");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPrice", "fldStockTakeProductPrice");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductType", "fldStockTakeProductType");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductSpecie", "fldStockTakeProductSpecie");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQtyCurrent", "fldStockTakeProductQtyCurrent");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeightCurrent", "fldStockTakeProductWeightCurrent");
                    sbcInsert.ColumnMappings.Add("StockTakeNote", "StockTakeNote");

                    await sbcInsert.WriteToServerAsync(dtInsert);
                }
            }
        }

        /// <summary>
        /// Applies the same enrichment as the progress overload above, without progress callbacks.
        /// It writes with a copier created from only the connection and transaction.
        /// </summary>
        public static async System.Threading.Tasks.Task FullInsertStocktakeBulk(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake objStocktake, List<StocktakeDetail> lstStocktakeDetails)
        {
            decimal decWeight = 1;

            // As in the overload above, levels are read once, before the loop, through the
            // caller's transaction.
            Dictionary<string, Tuple<int, decimal>> dicLevels = DBSQLProduct.GetLevels(scConnection, stTransaction);

            using (DataTable dtInsert = new DataTable())
            {
                dtInsert.Columns.Add("fldStockTakeProductDescription", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductPackage", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductWeight", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductQty", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductBarCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeGrade", typeof(string));
                dtInsert.Columns.Add("fldStockTakeBBD", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeEAN", typeof(long));
                dtInsert.Columns.Add("fldStockTakeDate", typeof(DateTime));
                dtInsert.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtInsert.Columns.Add("StockTakeScannedCode", typeof(string));
                dtInsert.Columns.Add("fldStockTakeSerial", typeof(long));
                dtInsert.Columns.Add("fldStockTakeProductPrice", typeof(decimal));
                dtInsert.Columns.Add("fldStockTakeProductType", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductSpecie", typeof(string));
                dtInsert.Columns.Add("fldStockTakeProductQtyCurrent", typeof(int));
                dtInsert.Columns.Add("fldStockTakeProductWeightCurrent", typeof(decimal));
                dtInsert.Columns.Add("StockTakeNote", typeof(string));

                // Each detail yields exactly one row, including details whose barcode failed to
                // parse or to look up.
                foreach (StocktakeDetail sdDetail in lstStocktakeDetails)
                {
                    DataRow drRow = dtInsert.NewRow();

                    string strDescription = string.Empty;
                    string strPackage = string.Empty;
                    decimal decProductWeight = decWeight;
                    int intProductQty = (int)sdDetail.Qty;
                    string strProductCode = string.Empty;
                    string strProductBarCode = sdDetail.BarcodeScanned;
                    string strGrade = string.Empty;
                    DateTime? dtBBD = sdDetail.DateEntered;
                    long lngEAN = 1;
                    DateTime dtDate = DateTime.Now;
                    long lngStockTakeLocationID = objStocktake.StocktakeLocationID;
                    string strScannedCode = null;
                    long lngSerial = 0;
                    decimal decProductPrice = 0;
                    string strProductType = "";
                    string strSpecie = "";
                    int? intProductQtyCurrent = null;
                    decimal? decProductWeightCurrent = null;
                    string strStocktakeNote = null;

                    if (sdDetail.OriginalBarcode != null)
                    {
                        strScannedCode = sdDetail.OriginalBarcode;
                    }

                    try
                    {
                        // Same parsing and lookups as the progress overload. A thrown exception
                        // becomes this row's note instead of ending the upload.
                        ProductBarcodeEntity pbBarcode = BarcodeHelper.ParseBarcode(sdDetail.OriginalBarcode, "", true);

                        if (pbBarcode != null
                            && !pbBarcode.IsPallet)
                        {
                            strProductCode = pbBarcode.ProductCode;
                            lngEAN = Converters.ConvertToLong(pbBarcode.ProductEANBarcode);
                            strDescription = pbBarcode.ProductDescription;
                            strPackage = pbBarcode.ProductPackage;
                            strGrade = pbBarcode.GradeCode;
                            dtBBD = sdDetail.DateEntered;
                            strProductBarCode = sdDetail.BarcodeScanned;
                            dtDate = DateTime.Now;
                            lngStockTakeLocationID = objStocktake.StocktakeLocationID;

                            if (sdDetail.OriginalBarcode != null)
                            {
                                strScannedCode = sdDetail.OriginalBarcode;
                            }

                            if (pbBarcode.ProductPrice.HasValue)
                            {
                                decProductPrice = pbBarcode.ProductPrice.Value;
                            }

                            ProductType ptProductType = App.Database.GetProductType(pbBarcode.ProductTypeID);

                            if (ptProductType != null)
                            {
                                strProductType = ptProductType.ProductTypeDescription;
                            }

                            Specie spSpecie = App.Database.GetSpecie(pbBarcode.ProductSpeciesCode);

                            if (spSpecie != null)
                            {
                                strSpecie = spSpecie.fldSpecieDescription;
                            }

                            if (dicLevels.ContainsKey(strProductCode))
                            {
                                intProductQtyCurrent = dicLevels[strProductCode].Item1;
                                decProductWeightCurrent = dicLevels[strProductCode].Item2;
                            }

                            if (pbBarcode.ProductTraceble)
                            {
                                // The lookup runs inside the caller's transaction, so it can see
                                // rows that transaction has written but not yet committed.
                                Transaction transaction = await SQLHelper.LookupTransactionAsync(scConnection, stTransaction, pbBarcode);

                                if (transaction != null)
                                {
                                    lngSerial = transaction.TransactionID;

                                    if (pbBarcode.PiecesDependant)
                                    {
                                        if (pbBarcode.HasCount)
                                        {
                                            intProductQty = (int)pbBarcode.ProductQty;
                                        }
                                        else
                                        {
                                            intProductQty = transaction.TransactionPieces;
                                        }
                                    }
                                    else
                                    {
                                        if (pbBarcode.HasCount)
                                        {
                                            intProductQty = (int)pbBarcode.ProductQty;
                                        }
                                        else
                                        {
                                            intProductQty = (int)sdDetail.Qty;
                                        }
                                    }

                                    if (pbBarcode.HasNetWeight)
                                    {
                                        decProductWeight = pbBarcode.ProductWeight;
                                    }
                                    else
                                    {
                                        decProductWeight = transaction.TransactionNetWeight;
                                    }
                                }
                                else
                                {
                                    if (pbBarcode.HasCount)
                                    {
                                        intProductQty = (int)pbBarcode.ProductQty;
                                    }
                                    else
                                    {
                                        intProductQty = (int)sdDetail.Qty;
                                    }

                                    if (pbBarcode.HasNetWeight)
                                    {
                                        decProductWeight = pbBarcode.ProductWeight;
                                    }
                                }
                            }
                            else
                            {
                                if (pbBarcode.HasCount)
                                {
                                    intProductQty = (int)pbBarcode.ProductQty;
                                }
                                else
                                {
                                    intProductQty = (int)sdDetail.Qty;
                                }

                                if (pbBarcode.HasNetWeight)
                                {
                                    decProductWeight = pbBarcode.ProductWeight;
                                }
                            }
                        }
                    }
                    catch (ProductNotFoundException pnfException)
                    {
                        strStocktakeNote = "Upload error - " + pnfException.Message;
                    }
                    catch (Exception ex)
                    {
                        strStocktakeNote = "Upload error - " + ex.Message;
                    }

                    // Defaults and lookup results are combined exactly as in the progress
                    // overload, so both overloads produce the same rows for the same input, apart
                    // from clock times.
                    drRow["fldStockTakeProductDescription"] = strDescription;
                    drRow["fldStockTakeProductPackage"] = strPackage;
                    drRow["fldStockTakeProductWeight"] = decProductWeight;
                    drRow["fldStockTakeProductQty"] = intProductQty;
                    drRow["fldStockTakeProductCode"] = strProductCode;
                    drRow["fldStockTakeProductBarCode"] = strProductBarCode;
                    drRow["fldStockTakeGrade"] = strGrade;
                    drRow["fldStockTakeBBD"] = dtBBD;
                    drRow["fldStockTakeEAN"] = lngEAN;
                    drRow["fldStockTakeDate"] = dtDate;
                    drRow["fldStockTakeLocationID"] = lngStockTakeLocationID;
                    drRow["StockTakeScannedCode"] = strScannedCode;
                    drRow["fldStockTakeSerial"] = lngSerial;
                    drRow["fldStockTakeProductPrice"] = decProductPrice;
                    drRow["fldStockTakeProductType"] = strProductType;
                    drRow["fldStockTakeProductSpecie"] = strSpecie;

                    if (intProductQtyCurrent.HasValue)
                    {
                        drRow["fldStockTakeProductQtyCurrent"] = intProductQtyCurrent.Value;
                    }
                    else
                    {
                        drRow["fldStockTakeProductQtyCurrent"] = DBNull.Value;
                    }

                    if (decProductWeightCurrent.HasValue)
                    {
                        drRow["fldStockTakeProductWeightCurrent"] = decProductWeightCurrent.Value;
                    }
                    else
                    {
                        drRow["fldStockTakeProductWeightCurrent"] = DBNull.Value;
                    }

                    if (strStocktakeNote != null)
                    {
                        drRow["StockTakeNote"] = strStocktakeNote;
                    }
                    else
                    {
                        drRow["StockTakeNote"] = DBNull.Value;
                    }

                    // No progress is reported here. The only feedback is the completion or failure
                    // of the returned task.
                    dtInsert.Rows.Add(drRow);

                    strScannedCode = null;
                    strStocktakeNote = null;
                }

                // Without a notify interval or handler, the copy runs with no progress callbacks.
                using (SqlBulkCopy sbcInsert = new SqlBulkCopy(scConnection, stTransaction))
                {
                    sbcInsert.BatchSize = 1000;
                    sbcInsert.DestinationTableName = "STOCKTAKE";

                    sbcInsert.ColumnMappings.Add("fldStockTakeProductDescription", "fldStockTakeProductDescription");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPackage", "fldStockTakeProductPackage");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeight", "fldStockTakeProductWeight");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQty", "fldStockTakeProductQty");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductCode", "fldStockTakeProductCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductBarCode", "fldStockTakeProductBarCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeGrade", "fldStockTakeGrade");
                    sbcInsert.ColumnMappings.Add("fldStockTakeBBD", "fldStockTakeBBD");
                    sbcInsert.ColumnMappings.Add("fldStockTakeEAN", "fldStockTakeEAN");
                    sbcInsert.ColumnMappings.Add("fldStockTakeDate", "fldStockTakeDate");
                    sbcInsert.ColumnMappings.Add("fldStockTakeLocationID", "fldStockTakeLocationID");
                    sbcInsert.ColumnMappings.Add("StockTakeScannedCode", "StockTakeScannedCode");
                    sbcInsert.ColumnMappings.Add("fldStockTakeSerial", "fldStockTakeSerial");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductPrice", "fldStockTakeProductPrice");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductType", "fldStockTakeProductType");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductSpecie", "fldStockTakeProductSpecie");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductQtyCurrent", "fldStockTakeProductQtyCurrent");
                    sbcInsert.ColumnMappings.Add("fldStockTakeProductWeightCurrent", "fldStockTakeProductWeightCurrent");
                    sbcInsert.ColumnMappings.Add("StockTakeNote", "StockTakeNote");

                    await sbcInsert.WriteToServerAsync(dtInsert);
                }
            }
        }

        /// <summary>
        /// Inserts one detail as a single STOCKTAKE row, using a parameterized command on the
        /// caller's connection and transaction. It uses the same fixed values as
        /// InsertStocktakeBulk: empty description, package, code and grade, weight 1 and EAN 1.
        /// </summary>
        public static void InsertStocktake(SqlConnection scConnection, SqlTransaction stTransaction, Stocktake objStocktake, StocktakeDetail objStocktakeDetail)
        {
            // The date is CURRENT_TIMESTAMP, taken from the server's clock rather than the local
            // clock used by the bulk uploads. The original barcode is passed as
            // @fldStockTakeOriginalBarcode and lands in StockTakeScannedCode because VALUES are
            // matched to the column list by position.
            string strTransaction = "INSERT INTO STOCKTAKE ( fldStockTakeProductDescription, fldStockTakeProductPackage, fldStockTakeProductWeight, fldStockTakeProductQty, fldStockTakeProductCode, fldStockTakeProductBarCode, fldStockTakeGrade, fldStockTakeBBD, fldStockTakeEAN, fldStockTakeDate, fldStockTakeLocationID, StockTakeScannedCode ) " +
                " VALUES ( " +
                " @fldStockTakeProductDescription, @fldStockTakeProductPackage, @fldStockTakeProductWeight, @fldStockTakeProductQty, @fldStockTakeProductCode, @fldStockTakeProductBarCode, @fldStockTakeGrade, @fldStockTakeBBD, @fldStockTakeEAN, CURRENT_TIMESTAMP, @fldStockTakeLocationID, @fldStockTakeOriginalBarcode )";

            try
            {
                // Parameters are bound by name, so the order in which they are added need not
                // follow the column list.
                using (SqlCommand scCommand = new SqlCommand(strTransaction, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductDescription", ""));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductPackage", ""));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductWeight", 1));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductQty", objStocktakeDetail.Qty));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductCode", ""));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeProductBarCode", objStocktakeDetail.BarcodeScanned));

                    // A null original barcode is sent as DBNull.Value, because a parameter whose
                    // Value is null counts as not supplied.
                    if (objStocktakeDetail.OriginalBarcode != null)
                    {
                        scCommand.Parameters.Add(new SqlParameter("@fldStockTakeOriginalBarcode", objStocktakeDetail.OriginalBarcode));
                    }
                    else
                    {
                        scCommand.Parameters.Add(new SqlParameter("@fldStockTakeOriginalBarcode", DBNull.Value));
                    }

                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeGrade", ""));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeBBD", objStocktakeDetail.DateEntered));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeEAN", "1"));
                    scCommand.Parameters.Add(new SqlParameter("@fldStockTakeLocationID", objStocktake.StocktakeLocationID));
                    scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Passes on whatever the command raised. The caller's transaction is left open for
                // the caller to roll back.
                throw ex;
            }
        }

        /// <summary>
        /// Reports whether any STOCKTAKE row for the location has a stocktake date inside the
        /// range. It opens and closes its own connection from the string. SQL BETWEEN includes both
        /// ends, so with a range from midnight to 23:59:59 a row stamped exactly 23:59:59 counts.
        /// Returns false when nothing matches.
        /// </summary>
        public static bool CheckStocktake(string strConnection, DateTime dteStartDate, DateTime dteEndDate, long lngStocktakeLocationID)
        {
            bool boolResult = false;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Only existence is tested: the method reads HasRows and never reads a column
                    // value.
                    using (SqlCommand scCommand = new SqlCommand("SELECT [fldStockTakeID] FROM [STOCKTAKE] WHERE ([fldStockTakeDate] BETWEEN @StartDate AND @EndDate) AND fldStockTakeLocationID = @StocktakeLocationID;", scConnection))
                    {
                        // Both bounds are sent as SQL datetime, which stores time in steps of
                        // about three milliseconds, so the bounds are rounded to that precision.
                        scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = dteStartDate;
                        scCommand.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = dteEndDate;
                        scCommand.Parameters.Add("@StocktakeLocationID", System.Data.SqlDbType.BigInt).Value = lngStocktakeLocationID;

                        using (SqlDataReader sdrResult = scCommand.ExecuteReader())
                        {
                            try
                            {
                                boolResult = sdrResult.HasRows;
                            }
                            finally
                            {
                                // Closing in finally makes sure the reader is closed even if
                                // HasRows throws, before the using block disposes it.
                                sdrResult.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return boolResult;
        }

        /// <summary>
        /// Deletes every STOCKTAKE row of the location whose stocktake date falls in the inclusive
        /// range. It uses its own connection, outside any caller transaction, and returns the
        /// number of rows deleted, or 0 when none match. The filter matches CheckStocktake's, so a
        /// true result there for the same arguments means this deletes at least one row, unless
        /// rows change between the two calls.
        /// </summary>
        public static int DeleteStocktakes(string strConnection, DateTime dteStartDate, DateTime dteEndDate, long lngStocktakeLocationID)
        {
            int intResult = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("DELETE FROM Stocktake WHERE ([fldStockTakeDate] BETWEEN @StartDate AND @EndDate) AND fldStockTakeLocationID = @StocktakeLocationID;", scConnection))
                    {
                        scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = dteStartDate;
                        scCommand.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = dteEndDate;
                        scCommand.Parameters.Add("@StocktakeLocationID", System.Data.SqlDbType.BigInt).Value = lngStocktakeLocationID;

                        // For a DELETE, ExecuteNonQuery returns the number of rows removed, and
                        // that becomes the result.
                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();

                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Marks every uncommitted STOCKTAKE row as committed by the given operator at the given
        /// time, and returns how many rows were marked. A row counts as uncommitted only when both
        /// commit columns are null. There is no location or date filter, so uncommitted rows of all
        /// locations are committed together. A second call marks only rows added since the first
        /// and returns 0 if there are none.
        /// </summary>
        public static int CommitStocktake(string strConnection, int intOperatorCode, DateTime dtCommitDate)
        {
            int intResult = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [Stocktake] SET [StocktakeCommit] = @StocktakeCommit, [StocktakeCommitDateTime] = @StocktakeCommitDateTime WHERE [StocktakeCommit] IS NULL AND [StocktakeCommitDateTime] IS NULL;", scConnection))
                    {
                        // The operator code is stored as text: operator 42 is written as the
                        // string "42" in an NVarChar parameter.
                        scCommand.Parameters.Add("@StocktakeCommit", System.Data.SqlDbType.NVarChar).Value = intOperatorCode.ToString();
                        scCommand.Parameters.Add("@StocktakeCommitDateTime", System.Data.SqlDbType.DateTime).Value = dtCommitDate;

                        // The update count is returned as is, so a caller can tell a commit that
                        // marked nothing (0) from one that marked rows.
                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }
        #endregion
    }
}
