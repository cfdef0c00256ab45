/*
 * Holds app-wide constants and mutable static settings: customer codes, an update address, sizes
 * and limits, connection strings, a barcode format and screen labels for one customer.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Valtatia.PCS.Mobile
{
    public partial class MyDeclaration
    {

        /// <summary>
        /// A const value is compiled into every assembly that uses it, so changing it needs those
        /// assemblies rebuilt.
        /// </summary>
        public const string AndroidUpdateUrl = "https://updates.example/AndroidUpdate/VersionList.aspx?package=com.valtatia.pcs.mobile";


        /// <summary>
        /// Customer codes whose names often differ from their values, for example ObroTroCustom
        /// holds "MGA", so match on the value.
        /// </summary>
        public const string MelrelinCustom = "Melrelin";
        public const string CyreBexCustom = "CyreBex";
        public const string GALNETRACustom = "GALNETRA";
        public const string ObroTroCustom = "MGA";
        public const string DBCCustom = "DBC";
        public const string ValdaFenMeatsCustom = "FCM";
        public const string BravoTorCustom = "CBR";
        public const string HomestyleCustom = "HMST";
        public const string ElvilixCustom = "FLT";
        public const string DrasaLorCustom = "RCS";




        /// <summary>
        /// Only the folder is stored here, with no file name appended.
        /// </summary>
        public static string LicenseFilePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
        public const int ReducedPacketSizeValue = 1000;

        //Usage of syncfusion control requires a dedicated registration key
        public const string SyncfusionKey = "YOUR_SYNCFUSION_LICENSE_KEY";
        /// <summary>
        /// Empty until assigned at runtime, and static, so the whole process shares it.
        /// </summary>
        public static string SQLConnectionString = "";
        public static string SQLSMSConnectionString = "";
        public static bool GetLevelFromSerialNo;
        public static string DeviceName = "";
        public static int ListViewLoadTotalRow = 20; //load 20 rows first
        /// <summary>
        /// Stays 0, the int default, until it is set.
        /// </summary>
        public static int StocktakeListRecordLimit;

        //Data Decoder
        public static string PriceEmbeddedBarcodeFormat = "";

        #region GALNETRA
        /// <summary>
        /// Label text for GALNETRA container screens, where the trailing colons and spaces belong
        /// to the text.
        /// </summary>
        public static string GALNETRAContainerID = "Bucket No: ";
        public static bool GALNETRAContainer = true;
        public static string GALNETRAContainerTitle = "Select a Bucket No: ";
        public static string GALNETRAListOfCartons = "List Of Drums:";
        #endregion

        public static bool RefreshMenu = true; //true if the menu need to be refresh
    }
}
