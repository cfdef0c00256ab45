/*
 * Carries one pallet record read from a remote query, together with the product's EAN and
 * weight-base flag. The reader constructor delegates to FromReader. FromReader can also be called
 * again on an existing instance to overwrite its fields from the reader's current row.
 */
using Valtatia.PCS.Mobile.Helpers;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PalletRemote
    {
        public Guid PalletRemoteID { get; set; }
        public long PalletRemotePalletID { get; set; }
        public string PalletRemoteSerial { get; set; }
        public string PalletRemoteProductCode { get; set; }
        public DateTime PalletRemoteDate { get; set; }
        public DateTime PalletRemoteExpDate { get; set; }
        public int PalletRemotePieces { get; set; }
        public decimal PalletRemoteWeight { get; set; }
        public string ProductEAN { get; set; }
        public bool ProductWeightBase { get; set; }
        public string PalletRemoteSupplierCode { get; set; }
        public string PalletRemoteExternalSerial { get; set; }
        public PalletRemote()
        {

        }
        public PalletRemote(Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlDataReader drReader)
        {
            FromReader(drReader);
        }
        /// <summary>
        /// Each column is read by name and turned into text with ToString, then parsed. The ID goes
        /// through the Guid constructor, the dates through Convert.ToDateTime, and the numbers and
        /// flag through the Converters helpers. The query must return every one of these column
        /// names, including the two fldProduct columns.
        /// </summary>
        public void FromReader(Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlDataReader drReader)
        {
            // new Guid(string) throws FormatException when the text is not a GUID, so a missing or
            // malformed ID aborts the whole read.
            PalletRemoteID = new Guid(drReader["PalletRemoteID"].ToString());
            PalletRemotePalletID = Converters.ConvertToLong(drReader["PalletRemotePalletID"].ToString());
            PalletRemoteSerial = drReader["PalletRemoteSerial"].ToString();
            PalletRemoteProductCode = drReader["PalletRemoteProductCode"].ToString();
            // Convert.ToDateTime parses the text using the current culture's date format, so the
            // text must be in a form that culture accepts.
            PalletRemoteDate = Convert.ToDateTime(drReader["PalletRemoteDate"].ToString());
            PalletRemoteExpDate = Convert.ToDateTime(drReader["PalletRemoteExpDate"].ToString());
            PalletRemotePieces = Converters.ConvertToInteger(drReader["PalletRemotePieces"].ToString());
            PalletRemoteWeight = Converters.ConvertToDecimal(drReader["PalletRemoteWeight"].ToString());
            ProductEAN = drReader["fldProductEANBarcode"].ToString();
            ProductWeightBase = Converters.ConvertToBoolean(drReader["fldProductWeightBase"].ToString());
            PalletRemoteExternalSerial = drReader["PalletRemoteExternalSerial"].ToString();
        }
    }
}
