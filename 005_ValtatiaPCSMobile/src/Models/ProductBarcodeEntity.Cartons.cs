using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Models
{
    /// <summary>
    /// The carton the barcode stands for in TRANSACTION (its serial number is the carton's
    /// fldTransactionID) and, with the packet logic, its packets (bags) in CartonDetails: reading
    /// them, selling, sub-operating and recalling them with the carton, and re-assembling a carton
    /// from scanned bags.
    /// </summary>
    public partial class ProductBarcodeEntity
    {
        #region Transaction
        /// <summary>
        /// The carton's TRANSACTION values, as FindTransaction read them.
        /// </summary>
        public bool TransactionSold { get; set; }
        public string TransactionCustomer { get; set; } = string.Empty;
        public string TransactionStateDescription { get; set; } = string.Empty;
        public DateTime TransactionExpiryDate { get; set; }
        public long BatchID { get; set; }
        /// <summary>
        /// The pieces and weight the carton had in TRANSACTION before it was re-assembled.
        /// </summary>
        public decimal OriginalQty { get; set; }
        public decimal OriginalWeight { get; set; }
        #endregion Transaction

        #region Packets
        /// <summary>
        /// False when the serial number is a packet (bag) rather than a carton.
        /// </summary>
        public bool IsCarton { get; set; } = true;
        /// <summary>
        /// The serial's own CartonDetails row when it is a packet, else null.
        /// </summary>
        public CartonDetails Packet { get; set; }
        /// <summary>
        /// The packets of the carton.
        /// </summary>
        public List<CartonDetails> Packets { get; set; } = new List<CartonDetails>();
        public bool HasPacket => Packet != null;
        /// <summary>
        /// True when the serial takes part in the packet logic: a carton holding packets, or a
        /// packet.
        /// </summary>
        public bool HasPackets => HasPacket || (Packets != null && Packets.Count > 0);
        #endregion Packets

        #region Reading
        /// <summary>
        /// Fills the entity from its carton's TRANSACTION row: the serial number becomes the
        /// carton's ID, the quantity and weight its pieces and net weight.
        /// </summary>
        void SetTransaction(Transaction tTransaction)
        {
            ProductSerialNo = tTransaction.TransactionID.ToString();
            HasSerialNo = true;
            if (!string.IsNullOrEmpty(tTransaction.ExternalSerial) && string.IsNullOrEmpty(ProductExternalSerialNo))
                ProductExternalSerialNo = tTransaction.ExternalSerial;
            if (string.IsNullOrEmpty(ProductCode))
                ProductCode = tTransaction.ProductCode ?? string.Empty;
            if (string.IsNullOrEmpty(ProductEANBarcode))
                ProductEANBarcode = tTransaction.ProductEAN ?? string.Empty;
            ProductQty = tTransaction.TransactionPieces;
            ProductWeight = tTransaction.TransactionNetWeight;
            OriginalQty = ProductQty;
            OriginalWeight = ProductWeight;
            TransactionSold = tTransaction.TransactionSold;
            TransactionCustomer = tTransaction.TransactionCustomer ?? string.Empty;
            TransactionStateDescription = tTransaction.TransactionStateDescription ?? string.Empty;
            TransactionExpiryDate = tTransaction.TransactionExpiryDate;
            BatchID = tTransaction.BatchID;
            UseBy = tTransaction.TransactionExpiryDate;
            if (ProductionDate == null)
                ProductionDate = tTransaction.TransactionDateTime;
        }

        /// <summary>
        /// Copies the product's details from the local cache (as the barcode parser does).
        /// </summary>
        void SetProduct()
        {
            Product objProduct = App.Database?.GetProduct(ProductCode, true);
            if (objProduct == null)
                return;
            ProductDescription = objProduct.ProductDescription;
            ProductPackage = objProduct.ProductPackage;
            ProductCategoryDescription = objProduct.ProductCategoryDescription;
            GradeCode = objProduct.ProductGrade;
            ProductExport = objProduct.ProductExport;
            ProductSpeciesCode = objProduct.SpeciesCode;
            ProductTypeID = objProduct.ProductTypeID;
            ProductWeightBase = objProduct.ProductWeightBase;
            ProductFixedWeight = objProduct.ProductFixWeight;
            ProductMinWeight = objProduct.ProductMinWeight;
            ProductPrice = objProduct.ProductPrice;
            PiecesDependant = objProduct.ProductPiecesDependent;
            Pieces = objProduct.ProductPieces;
        }

        /// <summary>
        /// Reads the carton's packets, or the packet's own row, and whether it is a carton.
        /// </summary>
        async Task ReadPackets(SqlConnection scConnection, bool blnIncludeSold)
        {
            IsCarton = await CartonDetails.IsCartonAsync(scConnection, SerialNo);
            Packet = await CartonDetails.GetPacketAsync(scConnection, SerialNo, true);
            Packets = IsCarton ? await CartonDetails.GetPacketsAsync(scConnection, SerialNo, blnIncludeSold) : new List<CartonDetails>();
        }

        /// <summary>
        /// Finds the carton the barcode stands for and reads its TRANSACTION values and packets.
        /// </summary>
        public async Task FindTransaction()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                Transaction tTransaction = await DBSQLTransaction.GetTransactionByIDAsync(scConnection, this);
                if (tTransaction == null)
                    throw new AlertException("Serial No (" + ProductSerialNo + ") could not be found!");
                SetTransaction(tTransaction);
                await ReadPackets(scConnection, true);
            }
        }

        /// <summary>
        /// Every carton whose ID or external serial is the text typed, newest first, each read as
        /// FindTransaction reads it.
        /// </summary>
        public static async Task<List<ProductBarcodeEntity>> FindTransactionBySerial(string strSerialNo)
        {
            List<ProductBarcodeEntity> lstBarcodes = new List<ProductBarcodeEntity>();
            strSerialNo = (strSerialNo ?? string.Empty).Trim();

            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                List<long> lstIDs = new List<long>();
                using (SqlCommand scCommand = new SqlCommand("SELECT [fldTransactionID] FROM [TRANSACTION] WHERE [fldTransactionID] = @TransactionID OR [fldExternalSerial] = @SerialNo ORDER BY [fldTransactionID] DESC;", scConnection))
                {
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = Converters.ConvertToLong(strSerialNo);
                    scCommand.Parameters.Add("@SerialNo", SqlDbType.NVarChar).Value = strSerialNo;
                    using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        while (sdrReader.Read())
                            lstIDs.Add(Convert.ToInt64(sdrReader.GetValue(0)));
                    }
                }

                foreach (long lngID in lstIDs)
                {
                    Transaction tTransaction = DBSQLTransaction.GetTransactionByID(scConnection, lngID);
                    if (tTransaction == null)
                        continue;
                    ProductBarcodeEntity pbeBarcode = new ProductBarcodeEntity { FullBarcode = strSerialNo };
                    pbeBarcode.SetTransaction(tTransaction);
                    pbeBarcode.SetProduct();
                    await pbeBarcode.ReadPackets(scConnection, true);
                    lstBarcodes.Add(pbeBarcode);
                }
            }

            return lstBarcodes;
        }

        /// <summary>
        /// Creates a new, empty carton of the product (in the default batch) to scan bags into.
        /// </summary>
        public static async Task<ProductBarcodeEntity> NewCarton(string strProductCode, string strEANBarcode)
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                long lngBatchID = await DBSQLTransaction.CheckForDefaultBatchAsync(scConnection);
                long lngID = Converters.ConvertToLong(DBSQLTransaction.InsertNewTransaction(scConnection, strProductCode, 0, lngBatchID, "", DateTime.Now));
                Transaction tTransaction = lngID > 0 ? DBSQLTransaction.GetTransactionByID(scConnection, lngID) : null;
                if (tTransaction == null)
                    throw new AlertException("Unable to create a new Carton for Product (" + strProductCode + ")!");

                ProductBarcodeEntity pbeBarcode = new ProductBarcodeEntity { ProductCode = strProductCode, ProductEANBarcode = strEANBarcode ?? string.Empty };
                pbeBarcode.SetTransaction(tTransaction);
                pbeBarcode.SetProduct();
                // The new carton holds nothing until bags are scanned into it.
                pbeBarcode.ResetCarton();
                return pbeBarcode;
            }
        }

        /// <summary>
        /// With the packet logic: the carton's quantity and weight become its packets' totals
        /// (unsold packets only unless blnIncludeSold). Also tells whether the serial is a carton.
        /// </summary>
        public async Task GetPacketQtyWgt(SqlConnection scConnection, bool blnIncludeSold)
        {
            await ReadPackets(scConnection, blnIncludeSold);
            SumPackets();
        }

        /// <summary>
        /// As GetPacketQtyWgt, with only the packets that were sent to a sub-operation (recall).
        /// </summary>
        public async Task GetSubOpPacketQtyWgt(SqlConnection scConnection)
        {
            IsCarton = await CartonDetails.IsCartonAsync(scConnection, SerialNo);
            Packet = await CartonDetails.GetSubOpPacketAsync(scConnection, SerialNo);
            Packets = IsCarton ? await CartonDetails.GetSubOpPacketsAsync(scConnection, SerialNo) : new List<CartonDetails>();
            SumPackets();
        }

        void SumPackets()
        {
            if (IsCarton && Packets.Count > 0)
            {
                ProductQty = Packets.Sum(p => p.CartonCurrentQuantity);
                ProductWeight = Packets.Sum(p => p.CartonCurrentWeight);
            }
        }

        /// <summary>
        /// The oldest unsold, unpalletised cartons of the product at the location, as many as
        /// ProductQty, each with its TRANSACTION values.
        /// </summary>
        public async Task<List<ProductBarcodeEntity>> GetOldestBarcodesAsync(SqlConnection scConnection, long lngPalletLocationID)
        {
            List<Transaction> lstTransactions = await DBSQLTransaction.GetOldestTransactions(scConnection, this, lngPalletLocationID);
            return ToBarcodes(scConnection, lstTransactions);
        }

        public List<ProductBarcodeEntity> GetOldestBarcodes(SqlConnection scConnection, long lngPalletLocationID)
        {
            List<Transaction> lstTransactions = DBSQLTransaction.GetOldestTransactions(scConnection, null, ProductCode, lngPalletLocationID)
                .Take((int)Math.Max(ProductQty, 0)).ToList();
            return ToBarcodes(scConnection, lstTransactions);
        }

        List<ProductBarcodeEntity> ToBarcodes(SqlConnection scConnection, List<Transaction> lstTransactions)
        {
            List<ProductBarcodeEntity> lstBarcodes = new List<ProductBarcodeEntity>();
            foreach (Transaction tOldest in lstTransactions)
            {
                Transaction tTransaction = DBSQLTransaction.GetTransactionByID(scConnection, tOldest.TransactionID);
                if (tTransaction == null)
                    continue;
                ProductBarcodeEntity pbeBarcode = (ProductBarcodeEntity)MemberwiseClone();
                pbeBarcode.Packet = null;
                pbeBarcode.Packets = new List<CartonDetails>();
                pbeBarcode.ProductExternalSerialNo = string.Empty;
                pbeBarcode.FullBarcode = string.Empty;
                pbeBarcode.SetTransaction(tTransaction);
                lstBarcodes.Add(pbeBarcode);
            }
            return lstBarcodes;
        }
        #endregion Reading

        #region Selling and sub-operations
        /// <summary>
        /// Sells the carton's unsold packets with it (to the order's customer).
        /// </summary>
        public async Task<int> SellCartonsPackets(SqlConnection scConnection, string strCustomer, string strNote, long lngStateID, long lngOrderID)
        {
            if (!IsCarton)
                return 0;
            return await CartonDetails.SellPacketsByCarton(scConnection, SerialNo, true, strCustomer, strNote, lngStateID, lngOrderID);
        }

        /// <summary>
        /// Sends the carton's unsold packets to the sub-operation with it.
        /// </summary>
        public async Task<int> SubOpCartonsPackets(SqlConnection scConnection, SqlTransaction stTransaction, long lngSubOpID, string strCustomer)
        {
            if (!IsCarton)
                return 0;
            return await CartonDetails.SubOpPacketsByCarton(scConnection, stTransaction, SerialNo, lngSubOpID, strCustomer);
        }

        /// <summary>
        /// Brings the carton's sub-operated packets back into stock with it.
        /// </summary>
        public async Task<int> RecallSubOpCartonsPackets(SqlConnection scConnection, SqlTransaction stTransaction)
        {
            if (!IsCarton)
                return 0;
            return await CartonDetails.RecallPacketsSubOpByCarton(scConnection, stTransaction, SerialNo);
        }

        /// <summary>
        /// Brings a sold carton (with its packets) or a sold packet back into stock.
        /// </summary>
        public async Task UnsellCartonOrPacket()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                CartonDetails.UnSellSerialNo(scConnection, SerialNo);
                if (IsCarton)
                    CartonDetails.UnSellPacketsByCartonID(scConnection, SerialNo);
            }
            TransactionSold = false;
            TransactionCustomer = string.Empty;
        }
        #endregion Selling and sub-operations

        #region Re-assembly
        /// <summary>
        /// Empties the carton before its bags are scanned into it again.
        /// </summary>
        public void ResetCarton()
        {
            ProductQty = 0;
            ProductWeight = 0;
            Packets = new List<CartonDetails>();
        }

        /// <summary>
        /// Adds a scanned bag's quantity and weight to the carton.
        /// </summary>
        public void ReAssembleCarton(ProductBarcodeEntity pbeBarcode)
        {
            ProductQty += pbeBarcode.ProductQty;
            ProductWeight += pbeBarcode.ProductWeight;
        }

        /// <summary>
        /// Makes the scanned carton or bag a packet (CartonDetails row, no carton yet).
        /// </summary>
        public async Task ConvertToPacket()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                await CartonDetails.ConvertToPacket(scConnection, SerialNo);
            }
            IsCarton = false;
        }

        /// <summary>
        /// Writes the re-assembled carton: its pieces and weight, and the scanned packets as its
        /// only packets.
        /// </summary>
        public async Task AssembleCarton()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                if (Packets.Count > 0)
                    await CartonDetails.ResetPacketCartons(scConnection, SerialNo, Packets.Select(p => p.PaketID).ToList());
                await UpdateCarton(scConnection);
            }
        }

        /// <summary>
        /// The carton's quantity and weight from its packets in the database (kept when it has none).
        /// </summary>
        public async Task ReCalculateQtyWgt()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                Packets = await CartonDetails.GetPacketsAsync(scConnection, SerialNo, true);
                SumPackets();
            }
        }

        /// <summary>
        /// Writes the carton's quantity and weight (and its packets' totals).
        /// </summary>
        public async Task ReCalculateCarton()
        {
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                await UpdateCarton(scConnection);
            }
        }

        async Task UpdateCarton(SqlConnection scConnection)
        {
            using (SqlCommand scCommand = new SqlCommand("UPDATE [TRANSACTION] SET [fldTransactionPieces] = @Pieces, [fldTransactionNetWeight] = @NetWeight, [fldTransactionCarton] = 1 WHERE [fldTransactionID] = @TransactionID;", scConnection))
            {
                scCommand.Parameters.Add("@Pieces", SqlDbType.Int).Value = (int)ProductQty;
                scCommand.Parameters.Add("@NetWeight", SqlDbType.Decimal).Value = ProductWeight;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = SerialNo;
                if (await scCommand.ExecuteNonQueryAsync() < 1)
                    throw new AlertException("Carton (" + ProductSerialNo + ") could not be found!");
            }
            await CartonDetails.UpdatePacketTotals(scConnection, SerialNo);
            IsCarton = true;
        }

        /// <summary>
        /// Queues the carton's label on the selected mobile printer.
        /// </summary>
        public async Task PrintCarton()
        {
            await DBSQLMobileLabelPrinter.PrintCartonAsync(SerialNo);
        }
        #endregion Re-assembly
    }
}
