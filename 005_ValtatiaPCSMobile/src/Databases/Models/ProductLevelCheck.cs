/*
 * Holds locally stored scan records for stock level checks and compares their totals with what the
 * server reports on hand. ProductLevelCheck rows are keyed by a Guid for SQLite and raise change
 * notifications when the barcode, quantity or weight change. GetLocationLevels reads the stored
 * checks for one product and merges them into one LocationLevel per location with summed new
 * quantity and weight. For each newly seen location it queries the server once for the current
 * unsold count and net weight.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductLevelCheck : INotifyPropertyChanged
    {
        #region vars
        private string m_strBarcodeScanned;
        private decimal m_decQty, m_decWeight;
        #endregion

        #region Proprties
        [PrimaryKey]
        public Guid ID { get; set; }
        public string BarcodeScanned
        {
            get => m_strBarcodeScanned;
            set
            {
                m_strBarcodeScanned = value; RaisePropertyChanged(nameof(BarcodeScanned));
            }
        }
        public string ProductCode { get; set; }
        public string ProductBarcode { get; set; }
        public string ProductDescription { get; set; }
        public string SerialNo { get; set; }
        public decimal Qty
        {
            get => m_decQty;
            set
            {
                m_decQty = value; RaisePropertyChanged(nameof(Qty));
            }
        }
        public decimal Weight
        {
            get => m_decWeight;
            set
            {
                m_decWeight = value; RaisePropertyChanged(nameof(Weight));
            }
        }
        public DateTime? DateEntered { get; set; }
        /// <summary>
        /// -1 is the value until a location is set; GetLocationLevels groups by LocationID, so all
        /// checks left at -1 fall into one shared group.
        /// </summary>
        public long LocationID { get; set; } = -1;
        #endregion

        #region INotifyPropertyChanged implementation
        public event PropertyChangedEventHandler PropertyChanged;
        private void RaisePropertyChanged(string name)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(name));
            }
        }
        #endregion

        #region Static Methods
        /// <summary>
        /// Entries appear in the order their locations are first met. Example: checks at location 5
        /// with Qty 2 and 3 and one at location 7 with Qty 1 give location 5 with NewQty 5 and
        /// location 7 with NewQty 1. The server is queried only when an entry is created, and the
        /// connection string is passed down for that query.
        /// </summary>
        public static async Task<List<LocationLevel>> GetLocationLevels(string strConnection, string strProductCode)
        {
            List<LocationLevel> lstLocationLevels = new();
            foreach (ProductLevelCheck plcLevel in await App.Database.GetProductLevelChecks(strProductCode))
            {
                LocationLevel? llLevel = lstLocationLevels.FirstOrDefault(i => i.ProductCode == strProductCode && i.LocationID == plcLevel.LocationID);
                if (llLevel == null)
                {
                    llLevel = new()
                    {
                        ProductCode = strProductCode,
                        NewQty = plcLevel.Qty,
                        NewWeight = plcLevel.Weight,
                        LocationID = plcLevel.LocationID
                    };
                    // Awaited before the entry is added, so a server error here ends the whole
                    // method and no partial list is returned.
                    await llLevel.GetCurrentLevelAsync(strConnection);
                    lstLocationLevels.Add(llLevel);
                }
                else
                {
                    llLevel.NewQty += plcLevel.Qty;
                    llLevel.NewWeight += plcLevel.Weight;
                }
            }

            return lstLocationLevels;
        }
        #endregion

        /// <summary>
        /// Pairs a location's counted totals, NewQty and NewWeight, with the server's current
        /// figures, Qty and Weight, for one product.
        /// </summary>
        public class LocationLevel
        {
            public string ProductCode { get; set; }
            public decimal Qty { get; set; }
            public decimal Weight { get; set; }
            public decimal NewQty { get; set; }
            public decimal NewWeight { get; set; }
            public long LocationID { get; set; } = -1;

            /// <summary>
            /// Opens its own connection from the string, so each call is a separate round trip. Qty
            /// becomes the number of unsold transactions for the product at the location, and
            /// Weight becomes the sum of their net weights. If no row is read, both keep their
            /// earlier values.
            /// </summary>
            public async Task GetCurrentLevelAsync(string strConnection)
            {
                string strSql = "SELECT COUNT(t.[fldTransactionID]) AS [fldProductLevel], SUM(t.[fldTransactionNetWeight]) AS [fldProductLevelWeight] FROM [TransactionAdditional] AS ta " +
                    "INNER JOIN [TRANSACTION] AS t ON t.[fldTransactionID] = ta.[fldTransactionID] AND t.[fldProductCode] = @ProductCode " +
                    "WHERE ta.[fldPalletLocationID] = @LocationID AND t.[fldTransactionSold] = 0;";
                using (SqlConnection scConnection = new(strConnection))
                {
                    await scConnection.OpenAsync();
                    using (SqlCommand scCommand = new(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = ProductCode;
                        scCommand.Parameters.Add("@LocationID", SqlDbType.BigInt).Value = LocationID;
                        using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                        {
                            try
                            {
                                if (sdrReader.HasRows && sdrReader.Read())
                                {
                                    // With no matching transactions COUNT gives 0 but SUM gives
                                    // NULL, which reads as an empty string and fails to parse,
                                    // leaving 0. Weight therefore ends at 0 too. Negative results
                                    // are clamped to 0 as well.
                                    decimal.TryParse(sdrReader["fldProductLevel"].ToString(), out decimal decProductLevel);
                                    if (decProductLevel < 0)
                                        decProductLevel = 0;

                                    decimal.TryParse(sdrReader["fldProductLevelWeight"].ToString(), out decimal decProductLevelWeight);
                                    if (decProductLevelWeight < 0)
                                        decProductLevelWeight = 0;

                                    Qty = decProductLevel;
                                    Weight = decProductLevelWeight;
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
        }

    }
}
