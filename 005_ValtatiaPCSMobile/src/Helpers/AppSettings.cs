/*
 * Keeps the app's configuration in the platform key-value store through the Plugin.Settings
 * CrossSettings API. Stored properties go to the store on every get and set, and the few computed
 * ones derive from them, so the class has no instance fields and every AppSettings object sees the
 * same values. Backup turns Instance into JSON with Json.NET. Load reads such JSON back, and doing
 * so runs the setters and rewrites the stored keys before five values are copied into
 * MyDeclaration. The file variants pick a file with Xamarin.Essentials or write one through an
 * IAndroidMethods dependency service, and a JSON event log and the last SQLite error text are kept
 * alongside the settings.
 */
using System;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Interfaces;
using Newtonsoft.Json;
using Plugin.Settings;
using Plugin.Settings.Abstractions;
using Xamarin.Essentials;
using Xamarin.Forms;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Helpers
{
    /// <summary>
    /// Most properties follow one pattern: the getter returns the stored value, or the given
    /// default when the key is absent, and the setter writes at once with no caching or validation.
    /// Keys mostly come from nameof, so renaming such a property changes its key and values saved
    /// earlier are no longer read. A few properties use fixed key strings instead, and those must
    /// keep their literal.
    /// </summary>
    public class AppSettings
    {
        /// <summary>
        /// Shared object used by callers; Load replaces it with a freshly deserialized one. Because
        /// the properties read the store directly, code still holding the previous object reads the
        /// same values as the new one.
        /// </summary>
        public static AppSettings Instance = new AppSettings();

        /// <summary>
        /// Base name for manual backups; GetBackupFilename adds a timestamp so that successive
        /// manual backups get distinct names.
        /// </summary>
        public const string BACKUP_FILENAME = "BACK_UP_SETTINGS";
        /// <summary>
        /// Name for the automatic backup. AutoBackup spells out the same text as a literal, so a
        /// change here must also be made there.
        /// </summary>
        public const string AUTO_BACKUP_FILENAME = "AUTO_BACK_UP_SETTINGS";

        /// <summary>
        /// Builds the manual backup name from the base name, an underscore, the current local time
        /// rendered with the custom format pattern in the interpolation hole, and the .txt
        /// extension. The pattern goes down to seconds, so two backups taken within the same second
        /// receive the same name.
        /// </summary>
        public static string GetBackupFilename()
        {
            return BACKUP_FILENAME + $"_{DateTime.Now: ddMMyyyhhmmss}" + ".txt";
        }

        /// <summary>
        /// Restores settings from JSON produced by Backup. Json.NET creates a new AppSettings and
        /// assigns each JSON property that has a public setter, so each such value is written
        /// straight into the store. Getter-only entries in the text, such as DeviceName or
        /// SQLPCSConnectionAvailable, are not assigned, and keys absent from the JSON keep whatever
        /// the store already held. Malformed text throws from Json.NET, and any setters reached
        /// before the error have already written their values.
        /// </summary>
        public static void Load(string strSettings)
        {
            // Instance must be replaced before the copies below, since they read through it.
            Instance = JsonConvert.DeserializeObject<AppSettings>(strSettings);
            // Copies the values that other code reads from MyDeclaration rather than from this
            // class. DeviceName here is the composed name-plus-number, not the stored
            // SetDeviceName.
            MyDeclaration.DeviceName = AppSettings.Instance.DeviceName;
            MyDeclaration.SQLConnectionString = AppSettings.Instance.SQLConnectionString;
            MyDeclaration.SQLSMSConnectionString = AppSettings.Instance.SQLSMSConnectionString;
            MyDeclaration.PriceEmbeddedBarcodeFormat = AppSettings.Instance.PriceEmbeddedBarcodeFormat;
            MyDeclaration.GetLevelFromSerialNo = AppSettings.Instance.GetLevelFromSerialNo;
        }

        /// <summary>
        /// Lets the user pick a file, reads it whole as text and hands it to Load. Returns true
        /// only when text was passed to Load. A cancelled pick, or text that IsEmpty flags, returns
        /// false and leaves the store untouched. Exceptions from opening, reading or parsing are
        /// not caught here and reach the caller.
        /// </summary>
        public static async Task<bool> LoadFromFile()
        {
            // PickAsync returns null when the user cancels the picker.
            var filePick = await FilePicker.PickAsync();

            if (filePick != null)
            {
                // MAKE SURE FILE EXISTS
                using (var sStream = await filePick.OpenReadAsync())
                {
                    // The using blocks dispose the reader and the stream on every path, including
                    // the early return from inside them.
                    using (var srReader = new System.IO.StreamReader(sStream))
                    {
                        var strSettings = await srReader.ReadToEndAsync();

                        // Only text that IsEmpty does not flag reaches Load; other text falls
                        // through to the false result.
                        if (!strSettings.IsEmpty())
                        {
                            Load(strSettings);
                            return true;
                        }
                    }
                }
            }

            // Reached after a cancelled pick or a file whose text was flagged empty.
            return false;
        }

        /// <summary>
        /// Serializes Instance with Json.NET defaults, which read every public instance property
        /// through its getter. The text therefore holds the current stored values, the computed
        /// ones (DeviceName, the two Available flags, MobilePrinterConnectionString), the SQL
        /// passwords and web service keys, and the event log twice, as EventLogs and
        /// EventLogObjects. The static Instance and the constants are not included. JSON names are
        /// property names, not storage keys, and they are what Load matches on.
        /// </summary>
        public static string Backup()
        {
            return JsonConvert.SerializeObject(AppSettings.Instance);
        }

        /// <summary>
        /// Writes a manual backup under a new timestamped name; the returned string comes straight
        /// from the platform WriteToFile implementation.
        /// </summary>
        public static string BackupToFile()
        {
            return DependencyService.Get<IAndroidMethods>().WriteToFile(AppSettings.GetBackupFilename(), Backup());
        }

        /// <summary>
        /// Writes the same JSON as BackupToFile, but always under one fixed name instead of a
        /// timestamped one.
        /// </summary>
        public static string AutoBackup()
        {
            return DependencyService.Get<IAndroidMethods>().WriteToFile("AUTO_BACK_UP_SETTINGS" + ".txt", Backup());
        }

        /// <summary>
        /// Resolved from the plugin on every access. Each call below passes null as the trailing
        /// file name argument, which selects the plugin's default store.
        /// </summary>
        static ISettings Settings => CrossSettings.Current;

        /// <summary>
        /// Composed on each read rather than stored: SetDeviceName, a dash, then UniqueDeviceID.
        /// With SetDeviceName "Scanner" and id 4 the result is "Scanner-4". On a fresh install,
        /// with no name saved and DeviceModel empty, the result is "-1". Being getter-only, it
        /// appears in backups but Load never writes it back.
        /// </summary>
        public string DeviceName
        {
            get
            {
                return SetDeviceName + "-" + UniqueDeviceID.ToString();
            }
        }

        /// <summary>
        /// Holds the chosen device name under the key "DeviceName", which is taken from the
        /// composed property's name and not from its own. While no name is saved, it falls back to
        /// DeviceModel as read from the store at that moment.
        /// </summary>
        public string SetDeviceName
        {
            get { return Settings.GetValueOrDefault(nameof(DeviceName), DeviceModel, null); }
            set { Settings.AddOrUpdateValue(nameof(DeviceName), value); }
        }

        /// <summary>
        /// Kept under the fixed key "UniqueDeviceNumber", which does not follow the property name.
        /// Reads 1 until a number is saved.
        /// </summary>
        public int UniqueDeviceID
        {
            get { return Settings.GetValueOrDefault("UniqueDeviceNumber", 1, null); }
            set { Settings.AddOrUpdateValue("UniqueDeviceNumber", value); }
        }

        /// <summary>
        /// Device identity values default to empty strings; within this class, only their own
        /// setters write them.
        /// </summary>
        public string DeviceAndroidID
        {
            get { return Settings.GetValueOrDefault(nameof(DeviceAndroidID), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(DeviceAndroidID), value); }
        }

        public string DeviceSerialNumber
        {
            get { return Settings.GetValueOrDefault(nameof(DeviceSerialNumber), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(DeviceSerialNumber), value); }
        }

        /// <summary>
        /// DeviceModel doubles as the fallback for SetDeviceName. While no explicit name is stored,
        /// changing the model also changes the composed DeviceName.
        /// </summary>
        public string DeviceModel
        {
            get { return Settings.GetValueOrDefault(nameof(DeviceModel), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(DeviceModel), value); }
        }

        public string DeviceMacAddress
        {
            get { return Settings.GetValueOrDefault(nameof(DeviceMacAddress), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(DeviceMacAddress), value); }
        }

        /// <summary>
        /// Unset, this reads as the word "Off" rather than an empty string, so callers see "Off" on
        /// a fresh install.
        /// </summary>
        public string ScannerDeviceType
        {
            get { return Settings.GetValueOrDefault(nameof(ScannerDeviceType), "Off", null); }
            set { Settings.AddOrUpdateValue(nameof(ScannerDeviceType), value); }
        }

        public string LicensedCompany
        {
            get { return Settings.GetValueOrDefault(nameof(LicensedCompany), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(LicensedCompany), value); }
        }

        /// <summary>
        /// Plain int that reads 0 until a value is saved.
        /// </summary>
        public int AutoLogoutInterval
        {
            get { return Settings.GetValueOrDefault(nameof(AutoLogoutInterval), 0, null); }
            set { Settings.AddOrUpdateValue(nameof(AutoLogoutInterval), value); }
        }

        public bool ChangeProductLevel
        {
            get { return Settings.GetValueOrDefault(nameof(ChangeProductLevel), true, null); }
            set { Settings.AddOrUpdateValue(nameof(ChangeProductLevel), value); }
        }

        /// <summary>
        /// Returns a built-in default until a value is stored. The stored or default value is part
        /// of Backup output like any other readable property.
        /// </summary>
        public string SettingsPassword
        {
            get { return Settings.GetValueOrDefault(nameof(SettingsPassword), "valtatia", null); }
            set { Settings.AddOrUpdateValue(nameof(SettingsPassword), value); }
        }

        /// <summary>
        /// Defaults to true, so the lock is on for a fresh install until something saves false.
        /// </summary>
        public bool SettingsMasterLock
        {
            get { return Settings.GetValueOrDefault(nameof(SettingsMasterLock), true, null); }
            set { Settings.AddOrUpdateValue(nameof(SettingsMasterLock), value); }
        }

        /// <summary>
        /// Stored as a JSON string. An absent key reads as the empty default and yields null.
        /// Assigning null stores the text "null", which is not empty and deserializes back to null,
        /// so the round trip stays consistent. Each read builds a new Operator object, so edits to
        /// a returned object are not kept until it is assigned back.
        /// </summary>
        public Operator Operator
        {
            get
            {
                string strOperator = Settings.GetValueOrDefault(nameof(Operator), string.Empty, null);
                if (strOperator == string.Empty)
                    return null;
                return JsonConvert.DeserializeObject<Operator>(strOperator);
            }
            set
            {
                string strOperator = JsonConvert.SerializeObject(value);
                Settings.AddOrUpdateValue(nameof(Operator), strOperator);
            }
        }



        /// <summary>
        /// Parts of the main SQL connection, each under its own key. The full string in
        /// SQLConnectionString is stored separately, and nothing in this class builds it from these
        /// parts.
        /// </summary>
        public string SQLDBServerName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLDBServerName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLDBServerName), value); }
        }

        public string SQLDBName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLDBName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLDBName), value); }
        }

        public string SQLDBLogin
        {
            get { return Settings.GetValueOrDefault(nameof(SQLDBLogin), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLDBLogin), value); }
        }

        public string SQLDBPassword
        {
            get { return Settings.GetValueOrDefault(nameof(SQLDBPassword), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLDBPassword), value); }
        }

        /// <summary>
        /// Timeouts are stored as strings, with "30" until saved; parsing them is left to the
        /// reader.
        /// </summary>
        public string SQLDBConnectionTimeout
        {
            get { return Settings.GetValueOrDefault(nameof(SQLDBConnectionTimeout), "30", null); }
            set { Settings.AddOrUpdateValue(nameof(SQLDBConnectionTimeout), value); }
        }

        /// <summary>
        /// Load copies this value into MyDeclaration.SQLConnectionString.
        /// </summary>
        public string SQLConnectionString
        {
            get { return Settings.GetValueOrDefault(nameof(SQLConnectionString), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLConnectionString), value); }
        }

        /// <summary>
        /// True when the stored main string has at least one non-whitespace character. Only the
        /// full string is checked, not its separate parts.
        /// </summary>
        public bool SQLPCSConnectionAvailable
        {
            get
            {
                return !string.IsNullOrWhiteSpace(this.SQLConnectionString);
            }
        }

        /// <summary>
        /// Same test applied to the SMS connection string.
        /// </summary>
        public bool SQLSMSConnectionAvailable
        {
            get
            {
                return !string.IsNullOrWhiteSpace(this.SQLSMSConnectionString);
            }
        }

        /// <summary>
        /// Packet-size flag for the main connection, false until saved.
        /// </summary>
        public bool PCSReducePacketSize
        {
            get { return Settings.GetValueOrDefault(nameof(PCSReducePacketSize), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PCSReducePacketSize), value); }
        }

        public int PCSReducePacketSizeValue
        {
            // While unset, this reads MyDeclaration.ReducedPacketSizeValue at each access, so a
            // different value there changes what this returns until a size is saved here.
            get { return Settings.GetValueOrDefault(nameof(PCSReducePacketSizeValue), MyDeclaration.ReducedPacketSizeValue, null); }
            set { Settings.AddOrUpdateValue(nameof(PCSReducePacketSizeValue), value); }
        }


        /// <summary>
        /// The SMS connection group mirrors the main group field by field, with its own keys, its
        /// own "30" timeout default and its own packet-size pair.
        /// </summary>
        public string SQLSMSDBServerName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSDBServerName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSDBServerName), value); }
        }

        public string SQLSMSDBName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSDBName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSDBName), value); }
        }

        public string SQLSMSDBLogin
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSDBLogin), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSDBLogin), value); }
        }

        public string SQLSMSDBPassword
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSDBPassword), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSDBPassword), value); }
        }

        public string SQLSMSDBConnectionTimeout
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSDBConnectionTimeout), "30", null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSDBConnectionTimeout), value); }
        }

        /// <summary>
        /// Load copies this value into MyDeclaration.SQLSMSConnectionString, and
        /// CheckSQLConnectionStrings requires it.
        /// </summary>
        public string SQLSMSConnectionString
        {
            get { return Settings.GetValueOrDefault(nameof(SQLSMSConnectionString), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLSMSConnectionString), value); }
        }

        public bool SMSReducePacketSize
        {
            get { return Settings.GetValueOrDefault(nameof(SMSReducePacketSize), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SMSReducePacketSize), value); }
        }

        public int SMSReducePacketSizeValue
        {
            get { return Settings.GetValueOrDefault(nameof(SMSReducePacketSizeValue), MyDeclaration.ReducedPacketSizeValue, null); }
            set { Settings.AddOrUpdateValue(nameof(SMSReducePacketSizeValue), value); }
        }


        /// <summary>
        /// The MP group mirrors the other two. Its full string is preferred by
        /// MobilePrinterConnectionString below whenever it is not blank.
        /// </summary>
        public string SQLMPDBServerName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPDBServerName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPDBServerName), value); }
        }

        public string SQLMPDBName
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPDBName), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPDBName), value); }
        }

        public string SQLMPDBLogin
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPDBLogin), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPDBLogin), value); }
        }

        public string SQLMPDBPassword
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPDBPassword), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPDBPassword), value); }
        }

        public string SQLMPDBConnectionTimeout
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPDBConnectionTimeout), "30", null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPDBConnectionTimeout), value); }
        }

        public string SQLMPConnectionString
        {
            get { return Settings.GetValueOrDefault(nameof(SQLMPConnectionString), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLMPConnectionString), value); }
        }

        public bool MPReducePacketSize
        {
            get { return Settings.GetValueOrDefault(nameof(MPReducePacketSize), false, null); }
            set { Settings.AddOrUpdateValue(nameof(MPReducePacketSize), value); }
        }

        public int MPReducePacketSizeValue
        {
            get { return Settings.GetValueOrDefault(nameof(MPReducePacketSizeValue), MyDeclaration.ReducedPacketSizeValue, null); }
            set { Settings.AddOrUpdateValue(nameof(MPReducePacketSizeValue), value); }
        }

        /// <summary>
        /// Stored flag, false until saved.
        /// </summary>
        public bool UseSQLMPConnectionString
        {
            get { return Settings.GetValueOrDefault(nameof(UseSQLMPConnectionString), false, null); }
            set { Settings.AddOrUpdateValue(nameof(UseSQLMPConnectionString), value); }
        }

        /// <summary>
        /// Chooses by content alone: the MP string when it has a non-whitespace character,
        /// otherwise the main string, which may itself be empty. For example, an MP value of " "
        /// falls through to SQLConnectionString. UseSQLMPConnectionString plays no part in this
        /// choice.
        /// </summary>
        public string MobilePrinterConnectionString
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(this.SQLMPConnectionString))
                    return this.SQLMPConnectionString;
                return this.SQLConnectionString;
            }
        }

        /// <summary>
        /// Stored as given; nothing in this class reads or builds it.
        /// </summary>
        public string SQLiteConnectionString
        {
            get { return Settings.GetValueOrDefault(nameof(SQLiteConnectionString), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLiteConnectionString), value); }
        }

        /// <summary>
        /// Returns a fixed pattern string until a format is saved. Load copies the stored value
        /// into MyDeclaration.
        /// </summary>
        public string PriceEmbeddedBarcodeFormat
        {
            get { return Settings.GetValueOrDefault(nameof(PriceEmbeddedBarcodeFormat), "CCCCCCCPPPPP", null); }
            set { Settings.AddOrUpdateValue(nameof(PriceEmbeddedBarcodeFormat), value); }
        }

        /// <summary>
        /// Defaults to true; Load copies it into MyDeclaration.GetLevelFromSerialNo.
        /// </summary>
        public bool GetLevelFromSerialNo
        {
            get { return Settings.GetValueOrDefault(nameof(GetLevelFromSerialNo), true, null); }
            set { Settings.AddOrUpdateValue(nameof(GetLevelFromSerialNo), value); }
        }

        /// <summary>
        /// Reads 100 until a limit is saved.
        /// </summary>
        public int StocktakeListRecordLimit
        {
            get { return Settings.GetValueOrDefault(nameof(StocktakeListRecordLimit), 100, null); }
            set { Settings.AddOrUpdateValue(nameof(StocktakeListRecordLimit), value); }
        }

        /// <summary>
        /// Printer IDs read -1 until an ID is saved.
        /// </summary>
        public int MobileLabelPrinterID
        {
            get { return Settings.GetValueOrDefault(nameof(MobileLabelPrinterID), -1, null); }
            set { Settings.AddOrUpdateValue(nameof(MobileLabelPrinterID), value); }
        }

        public int MobileReportPrinterID
        {
            get { return Settings.GetValueOrDefault(nameof(MobileReportPrinterID), -1, null); }
            set { Settings.AddOrUpdateValue(nameof(MobileReportPrinterID), value); }
        }

        public int MobileStockLabelPrinterID
        {
            get { return Settings.GetValueOrDefault(nameof(MobileStockLabelPrinterID), -1, null); }
            set { Settings.AddOrUpdateValue(nameof(MobileStockLabelPrinterID), value); }
        }

        /// <summary>
        /// These availability flags are stored on their own and are not derived from the printer
        /// IDs above. A flag can be true while the matching ID is still -1.
        /// </summary>
        public bool MobilePrintingAvailable
        {
            get { return Settings.GetValueOrDefault(nameof(MobilePrintingAvailable), false, null); }
            set { Settings.AddOrUpdateValue(nameof(MobilePrintingAvailable), value); }
        }

        public bool MobileStockLabelPrinterAvailable
        {
            get { return Settings.GetValueOrDefault(nameof(MobileStockLabelPrinterAvailable), false, null); }
            set { Settings.AddOrUpdateValue(nameof(MobileStockLabelPrinterAvailable), value); }
        }

        public bool MobileReportPrinterAvailable
        {
            get { return Settings.GetValueOrDefault(nameof(MobileReportPrinterAvailable), false, null); }
            set { Settings.AddOrUpdateValue(nameof(MobileReportPrinterAvailable), value); }
        }

        public bool MobilePrinterAvailable
        {
            get { return Settings.GetValueOrDefault(nameof(MobilePrinterAvailable), false, null); }
            set { Settings.AddOrUpdateValue(nameof(MobilePrinterAvailable), value); }
        }

        /// <summary>
        /// Empty until a mode is saved.
        /// </summary>
        public string CartonCountMode
        {
            get { return Settings.GetValueOrDefault(nameof(CartonCountMode), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(CartonCountMode), value); }
        }

        /// <summary>
        /// Several string settings default to fixed words: "DISPATCH" here, "ALL" next, "Default"
        /// for customer customization and "BREAK PALLET" for the sub-operation type. These literals
        /// are what a device returns before anything is saved.
        /// </summary>
        public string DefaultStockTransfer
        {
            get { return Settings.GetValueOrDefault(nameof(DefaultStockTransfer), "DISPATCH", null); }
            set { Settings.AddOrUpdateValue(nameof(DefaultStockTransfer), value); }
        }

        public string PalletBreakDownMethod
        {
            get { return Settings.GetValueOrDefault(nameof(PalletBreakDownMethod), "ALL", null); }
            set { Settings.AddOrUpdateValue(nameof(PalletBreakDownMethod), value); }
        }

        public bool ShowFullStocktakeList
        {
            get { return Settings.GetValueOrDefault(nameof(ShowFullStocktakeList), false, null); }
            set { Settings.AddOrUpdateValue(nameof(ShowFullStocktakeList), value); }
        }

        public bool PickSoldTransactions
        {
            get { return Settings.GetValueOrDefault(nameof(PickSoldTransactions), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PickSoldTransactions), value); }
        }

        /// <summary>
        /// Location IDs are stored as long. Int64.Parse("0") yields 0L, so the long overload of
        /// GetValueOrDefault is chosen; a plain 0 literal would select the int overload instead.
        /// The value reads 0 until saved.
        /// </summary>
        public long MyLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(MyLocationID), Int64.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(MyLocationID), value); }
        }

        public long MyTransitLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(MyTransitLocationID), Int64.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(MyTransitLocationID), value); }
        }

        /// <summary>
        /// Web service address and key, empty strings until saved.
        /// </summary>
        public string PCSWebServiceUrl
        {
            get { return Settings.GetValueOrDefault(nameof(PCSWebServiceUrl), "", null); }
            set { Settings.AddOrUpdateValue(nameof(PCSWebServiceUrl), value); }
        }

        public string PCSWebServiceApiKey
        {
            get { return Settings.GetValueOrDefault(nameof(PCSWebServiceApiKey), "", null); }
            set { Settings.AddOrUpdateValue(nameof(PCSWebServiceApiKey), value); }
        }

        public string DefaultCustomerCustomization
        {
            get { return Settings.GetValueOrDefault(nameof(DefaultCustomerCustomization), "Default", null); }
            set { Settings.AddOrUpdateValue(nameof(DefaultCustomerCustomization), value); }
        }

        /// <summary>
        /// Same long-typed default of 0 as the other location IDs.
        /// </summary>
        public long DefaultPalletLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(DefaultPalletLocationID), Int64.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(DefaultPalletLocationID), value); }
        }

        /// <summary>
        /// Returns true when any of nine values is null, empty or whitespace, so true means the
        /// setup is incomplete, not that it is valid. It covers the main string, login, password
        /// and server name, plus all five SMS fields. Timeouts and the MP group are not consulted.
        /// Example: with every main value set and only SQLSMSDBName blank, the result is true.
        /// </summary>
        public bool CheckSQLConnectionStrings()
        {
            return string.IsNullOrWhiteSpace(this.SQLConnectionString) ||
                    string.IsNullOrWhiteSpace(this.SQLDBLogin) ||
                    string.IsNullOrWhiteSpace(this.SQLDBPassword) ||
                    string.IsNullOrWhiteSpace(this.SQLDBServerName) ||
                    string.IsNullOrWhiteSpace(this.SQLSMSConnectionString) ||
                    string.IsNullOrWhiteSpace(this.SQLSMSDBLogin) ||
                    string.IsNullOrWhiteSpace(this.SQLSMSDBName) ||
                    string.IsNullOrWhiteSpace(this.SQLSMSDBPassword) ||
                    string.IsNullOrWhiteSpace(this.SQLSMSDBServerName);
        }

        public string SelectedTare
        {
            // The key comes from nameof(SelectedTare), which yields "SelectedTare".
            get { return Settings.GetValueOrDefault(nameof(SelectedTare), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SelectedTare), value); }
        }


        /// <summary>
        /// Kept alongside PCSWebServiceUrl under a separate key, empty until saved.
        /// </summary>
        public string PCSWebServiceOldUrl
        {
            get { return Settings.GetValueOrDefault(nameof(PCSWebServiceOldUrl), "", null); }
            set { Settings.AddOrUpdateValue(nameof(PCSWebServiceOldUrl), value); }
        }

        public string MSAWebServiceUrl
        {
            get { return Settings.GetValueOrDefault(nameof(MSAWebServiceUrl), "", null); }
            set { Settings.AddOrUpdateValue(nameof(MSAWebServiceUrl), value); }
        }

        //Mobile printing
        public string DBConnectionMobilePrinting
        {
            // Stored under its own key, apart from MobilePrinterConnectionString and
            // SQLMPConnectionString; none of these three reads another's key.
            get { return Settings.GetValueOrDefault(nameof(DBConnectionMobilePrinting), String.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(DBConnectionMobilePrinting), value); }
        }


        /// <summary>
        /// Login mode flags: entry without a password is off by default, and entry by operator code
        /// is on by default.
        /// </summary>
        public bool LoginWithoutPassword
        {
            get { return Settings.GetValueOrDefault(nameof(LoginWithoutPassword), false, null); }
            set { Settings.AddOrUpdateValue(nameof(LoginWithoutPassword), value); }
        }

        public bool LoginWithOperatorCode
        {
            get { return Settings.GetValueOrDefault(nameof(LoginWithOperatorCode), true, null); }
            set { Settings.AddOrUpdateValue(nameof(LoginWithOperatorCode), value); }
        }

        /// <summary>
        /// Upload and barcode acceptance flags, all false until saved.
        /// </summary>
        public bool AllowUploadWithoutClear
        {
            get { return Settings.GetValueOrDefault(nameof(AllowUploadWithoutClear), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowUploadWithoutClear), value); }
        }

        public bool AcceptNonTraceableBarcodes
        {
            get { return Settings.GetValueOrDefault(nameof(AcceptNonTraceableBarcodes), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AcceptNonTraceableBarcodes), value); }
        }

        public bool AcceptTraceableNoSerial
        {
            get { return Settings.GetValueOrDefault(nameof(AcceptTraceableNoSerial), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AcceptTraceableNoSerial), value); }
        }

        /// <summary>
        /// Uses the fixed key "IsPromptedForUpdate", which differs from the property name. Keep the
        /// literal if the property is renamed, so that an earlier answer is still seen.
        /// </summary>
        public bool HasPromptedForUpdate
        {
            get { return Settings.GetValueOrDefault("IsPromptedForUpdate", false, null); }
            set { Settings.AddOrUpdateValue("IsPromptedForUpdate", value); }
        }

        /// <summary>
        /// Free text stored under "Logs". It is separate from the EventLogs list further down.
        /// </summary>
        public string Logs
        {
            get { return Settings.GetValueOrDefault(nameof(Logs), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(Logs), value); }
        }

        public bool BarcodeReadNotification
        {
            get { return Settings.GetValueOrDefault(nameof(BarcodeReadNotification), false, null); }
            set { Settings.AddOrUpdateValue(nameof(BarcodeReadNotification), value); }
        }

        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool QRCodeEnabled
        {
            get { return Settings.GetValueOrDefault(nameof(QRCodeEnabled), true, null); }
            set { Settings.AddOrUpdateValue(nameof(QRCodeEnabled), value); }
        }

        /// <summary>
        /// Defaults to true, so the license reads as active until something saves false.
        /// </summary>
        public bool LicenseActive
        {
            get { return Settings.GetValueOrDefault(nameof(LicenseActive), true, null); }
            set { Settings.AddOrUpdateValue(nameof(LicenseActive), value); }
        }

        public bool AllowAllUsersToAssociate
        {
            get { return Settings.GetValueOrDefault(nameof(AllowAllUsersToAssociate), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowAllUsersToAssociate), value); }
        }

        /// <summary>
        /// Resource names default to literal words and are returned exactly as stored, with no
        /// check that they are non-empty.
        /// </summary>
        public string FindTransactionResource
        {
            get { return Settings.GetValueOrDefault(nameof(FindTransactionResource), "FindTransaction", null); }
            set { Settings.AddOrUpdateValue(nameof(FindTransactionResource), value); }
        }

        public string AddPalletDetailResource
        {
            get { return Settings.GetValueOrDefault(nameof(AddPalletDetailResource), "AddPalletDetail", null); }
            set { Settings.AddOrUpdateValue(nameof(AddPalletDetailResource), value); }
        }

        /// <summary>
        /// Camera scanner display flag, false until saved.
        /// </summary>
        public bool ShowCameraScanner
        {
            get { return Settings.GetValueOrDefault(nameof(ShowCameraScanner), false, null); }
            set { Settings.AddOrUpdateValue(nameof(ShowCameraScanner), value); }
        }

        public bool AllowClearAllPalletCartons
        {
            get { return Settings.GetValueOrDefault(nameof(AllowClearAllPalletCartons), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowClearAllPalletCartons), value); }
        }

        /// <summary>
        /// Goods received, sub-operation, order picking and pallet build each keep their own
        /// non-traceable defaults under separate keys. Default quantity is 1 and default location
        /// is 0, with long.Parse("0") again selecting the long overload.
        /// </summary>
        public bool GoodsReceivedNonTraceableDefaultScan
        {
            get { return Settings.GetValueOrDefault(nameof(GoodsReceivedNonTraceableDefaultScan), false, null); }
            set { Settings.AddOrUpdateValue(nameof(GoodsReceivedNonTraceableDefaultScan), value); }
        }

        public bool SubOpNonTraceableDefaultScan
        {
            get { return Settings.GetValueOrDefault(nameof(SubOpNonTraceableDefaultScan), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SubOpNonTraceableDefaultScan), value); }
        }

        public bool SubOpNonTraceableOnlyQty
        {
            get { return Settings.GetValueOrDefault(nameof(SubOpNonTraceableOnlyQty), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SubOpNonTraceableOnlyQty), value); }
        }

        public long SubOpNonTraceableDefaultLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(SubOpNonTraceableDefaultLocationID), long.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(SubOpNonTraceableDefaultLocationID), value); }
        }

        public int SubOpNonTraceableDefaultQty
        {
            get { return Settings.GetValueOrDefault(nameof(SubOpNonTraceableDefaultQty), 1, null); }
            set { Settings.AddOrUpdateValue(nameof(SubOpNonTraceableDefaultQty), value); }
        }

        public bool OrderPickingNonTraceableOnlyQty
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableOnlyQty), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableOnlyQty), value); }
        }


        public bool OrderPickingNonTraceableDefaultScan
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableDefaultScan), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableDefaultScan), value); }
        }

        public long OrderPickingNonTraceableDefaultLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableDefaultLocationID), long.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableDefaultLocationID), value); }
        }

        public int OrderPickingNonTraceableDefaultQty
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableDefaultQty), 1, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableDefaultQty), value); }
        }

        public bool PalletBuildNonTraceableDefaultScan
        {
            get { return Settings.GetValueOrDefault(nameof(PalletBuildNonTraceableDefaultScan), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PalletBuildNonTraceableDefaultScan), value); }
        }

        public bool PalletBuildNonTraceableOnlyQty
        {
            get { return Settings.GetValueOrDefault(nameof(PalletBuildNonTraceableOnlyQty), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PalletBuildNonTraceableOnlyQty), value); }
        }

        public long PalletBuildNonTraceableDefaultLocationID
        {
            get { return Settings.GetValueOrDefault(nameof(PalletBuildNonTraceableDefaultLocationID), long.Parse("0"), null); }
            set { Settings.AddOrUpdateValue(nameof(PalletBuildNonTraceableDefaultLocationID), value); }
        }

        public int PalletBuildNonTraceableDefaultQty
        {
            get { return Settings.GetValueOrDefault(nameof(PalletBuildNonTraceableDefaultQty), 1, null); }
            set { Settings.AddOrUpdateValue(nameof(PalletBuildNonTraceableDefaultQty), value); }
        }

        /// <summary>
        /// Property and key differ: the value lives under the fixed key "AllowSubOpSoldCartons" and
        /// defaults to true.
        /// </summary>
        public bool AllowSubOpSoldTransactions
        {
            get { return Settings.GetValueOrDefault("AllowSubOpSoldCartons", true, null); }
            set { Settings.AddOrUpdateValue("AllowSubOpSoldCartons", value); }
        }

        /// <summary>
        /// Order locking: the whole order is locked by default, the PC override is off by default,
        /// and the lock time reads 60 seconds until saved.
        /// </summary>
        public bool SMSLockEntireOrder
        {
            get { return Settings.GetValueOrDefault(nameof(SMSLockEntireOrder), true, null); }
            set { Settings.AddOrUpdateValue(nameof(SMSLockEntireOrder), value); }
        }

        public bool TransactionPCOverideLock
        {
            get { return Settings.GetValueOrDefault(nameof(TransactionPCOverideLock), false, null); }
            set { Settings.AddOrUpdateValue(nameof(TransactionPCOverideLock), value); }
        }

        public int DefaultOrderLockSeconds
        {
            get { return Settings.GetValueOrDefault(nameof(DefaultOrderLockSeconds), 60, null); }
            set { Settings.AddOrUpdateValue(nameof(DefaultOrderLockSeconds), value); }
        }


        /// <summary>
        /// Empty string until a site is saved.
        /// </summary>
        public string DefaultSite
        {
            get { return Settings.GetValueOrDefault(nameof(DefaultSite), "", null); }
            set { Settings.AddOrUpdateValue(nameof(DefaultSite), value); }
        }


        public bool DownloadDataBySegment
        {
            get { return Settings.GetValueOrDefault(nameof(DownloadDataBySegment), false, null); }
            set { Settings.AddOrUpdateValue(nameof(DownloadDataBySegment), value); }
        }

        /// <summary>
        /// Stored as the enum's int value and cast back on read. An unset key gives the enum value
        /// for 0. Any stored number is cast without a range check, so an int outside the defined
        /// members comes back as an undefined enum value rather than an error.
        /// </summary>
        public DataConnectionMethod DatabaseConnectionMethod
        {
            get { return (DataConnectionMethod)Settings.GetValueOrDefault(nameof(DatabaseConnectionMethod), 0, null); }
		    set { Settings.AddOrUpdateValue(nameof(DatabaseConnectionMethod), (int)value); }
        }

        public string SQLWebServiceUrl
        {
            get { return Settings.GetValueOrDefault(nameof(SQLWebServiceUrl), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLWebServiceUrl), value); }
        }

        /// <summary>
        /// Web service connection key, empty until saved; it is included in Backup output like the
        /// other stored strings.
        /// </summary>
        public string SQLWebServiceKey
        {
            get { return Settings.GetValueOrDefault(nameof(SQLWebServiceKey), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLWebServiceKey), value); }
        }

        public bool EncryptSQLConnection
        {
            get { return Settings.GetValueOrDefault(nameof(EncryptSQLConnection), false, null); }
            set { Settings.AddOrUpdateValue(nameof(EncryptSQLConnection), value); }
        }

        /// <summary>
        /// Diagnostics flag, false until saved.
        /// </summary>
        public bool LogSqlQueries
        {
            get { return Settings.GetValueOrDefault(nameof(LogSqlQueries), false, null); }
            set { Settings.AddOrUpdateValue(nameof(LogSqlQueries), value); }
        }

        /// <summary>
        /// Written by LogSqliteError with the most recent error only.
        /// </summary>
        public string SqliteErrors
        {
            get { return Settings.GetValueOrDefault(nameof(SqliteErrors), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(SqliteErrors), value); }
        }

        /// <summary>
        /// Non-traceable handling flags, all false until saved.
        /// </summary>
        public bool NonTraceablePerTransaction
        {
            get { return Settings.GetValueOrDefault(nameof(NonTraceablePerTransaction), false, null); }
            set { Settings.AddOrUpdateValue(nameof(NonTraceablePerTransaction), value); }
        }

        public bool NonTraceableCartonToPieces
        {
            get { return Settings.GetValueOrDefault(nameof(NonTraceableCartonToPieces), false, null); }
            set { Settings.AddOrUpdateValue(nameof(NonTraceableCartonToPieces), value); }
        }

        public bool NonTraceableBreakUpPallet
        {
            get { return Settings.GetValueOrDefault(nameof(NonTraceableBreakUpPallet), false, null); }
            set { Settings.AddOrUpdateValue(nameof(NonTraceableBreakUpPallet), value); }
        }

        public bool AllowMultipleStockTransfers
        {
            get { return Settings.GetValueOrDefault(nameof(AllowMultipleStockTransfers), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowMultipleStockTransfers), value); }
        }

        public bool SubOperationAddToBatch
        {
            get { return Settings.GetValueOrDefault(nameof(SubOperationAddToBatch), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SubOperationAddToBatch), value); }
        }

        /// <summary>
        /// Defaults to the words "BREAK PALLET".
        /// </summary>
        public string SubOperationBreakPalletType
        {
            get { return Settings.GetValueOrDefault(nameof(SubOperationBreakPalletType), "BREAK PALLET", null); }
            set { Settings.AddOrUpdateValue(nameof(SubOperationBreakPalletType), value); }
        }

        public bool StocktakeIsSingleWeight
        {
            get { return Settings.GetValueOrDefault(nameof(StocktakeIsSingleWeight), false, null); }
            set { Settings.AddOrUpdateValue(nameof(StocktakeIsSingleWeight), value); }
        }

        public bool SavePalletID
        {
            get { return Settings.GetValueOrDefault(nameof(SavePalletID), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SavePalletID), value); }
        }

        /// <summary>
        /// The three sound flags default to true, so success, alert and failure sounds are on for a
        /// fresh install.
        /// </summary>
        public bool EmitSoundSuccess
        {
            get { return Settings.GetValueOrDefault(nameof(EmitSoundSuccess), true, null); }
            set { Settings.AddOrUpdateValue(nameof(EmitSoundSuccess), value); }
        }

        public bool EmitSoundAlert
        {
            get { return Settings.GetValueOrDefault(nameof(EmitSoundAlert), true, null); }
            set { Settings.AddOrUpdateValue(nameof(EmitSoundAlert), value); }
        }

        public bool EmitSoundFailure
        {
            get { return Settings.GetValueOrDefault(nameof(EmitSoundFailure), true, null); }
            set { Settings.AddOrUpdateValue(nameof(EmitSoundFailure), value); }
        }

        public bool GoodsReceivedCloseOnAddCarton
        {
            get { return Settings.GetValueOrDefault(nameof(GoodsReceivedCloseOnAddCarton), false, null); }
            set { Settings.AddOrUpdateValue(nameof(GoodsReceivedCloseOnAddCarton), value); }
        }

        /// <summary>
        /// Bill-to and ship-to text, empty until saved.
        /// </summary>
        public string OrderBillTo
        {
            get { return Settings.GetValueOrDefault(nameof(OrderBillTo), "", null); }
            set { Settings.AddOrUpdateValue(nameof(OrderBillTo), value); }
        }

        public string OrderShipTo
        {
            get { return Settings.GetValueOrDefault(nameof(OrderShipTo), "", null); }
            set { Settings.AddOrUpdateValue(nameof(OrderShipTo), value); }
        }

        /// <summary>
        /// Packet logic is allowed by default but not active until saved as true.
        /// </summary>
        public bool PacketLogicActive
        {
            get { return Settings.GetValueOrDefault(nameof(PacketLogicActive), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PacketLogicActive), value); }
        }

        public bool PacketLogicAllowed
        {
            get { return Settings.GetValueOrDefault(nameof(PacketLogicAllowed), true, null); }
            set { Settings.AddOrUpdateValue(nameof(PacketLogicAllowed), value); }
        }

        public bool UnSellOnStockTransfer
        {
            get { return Settings.GetValueOrDefault(nameof(UnSellOnStockTransfer), false, null); }
            set { Settings.AddOrUpdateValue(nameof(UnSellOnStockTransfer), value); }
        }

        public bool NoPromptOnSoldPalletCarton
        {
            get { return Settings.GetValueOrDefault(nameof(NoPromptOnSoldPalletCarton), false, null); }
            set { Settings.AddOrUpdateValue(nameof(NoPromptOnSoldPalletCarton), value); }
        }


        public bool CacheUnSoldTransactions
        {
            get { return Settings.GetValueOrDefault(nameof(CacheUnSoldTransactions), false, null); }
            set { Settings.AddOrUpdateValue(nameof(CacheUnSoldTransactions), value); }
        }

        public bool RequiredDownloadData
        {
            get { return Settings.GetValueOrDefault(nameof(RequiredDownloadData), false, null); }
            set { Settings.AddOrUpdateValue(nameof(RequiredDownloadData), value); }
        }

        /// <summary>
        /// Barcode and picking behaviour flags, false until saved.
        /// </summary>
        public bool OverrideAIVariableLength
        {
            get { return Settings.GetValueOrDefault(nameof(OverrideAIVariableLength), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OverrideAIVariableLength), value); }
        }

        public bool OrderPickingRecalcCartonCount
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingRecalcCartonCount), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingRecalcCartonCount), value); }
        }

        /// <summary>
        /// Int counters and day offsets read 0 until saved.
        /// </summary>
        public int PromptUserPrintQtyExceeded
        {
            get { return Settings.GetValueOrDefault(nameof(PromptUserPrintQtyExceeded), 0, null); }
            set { Settings.AddOrUpdateValue(nameof(PromptUserPrintQtyExceeded), value); }
        }

        public int OrderPickingStartDateOffset
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingStartDateOffset), 0, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingStartDateOffset), value); }
        }

        public int OrderPickingEndDateOffset
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingEndDateOffset), 0, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingEndDateOffset), value); }
        }

        public bool EnableStocktakeBarcodeAssociation
        {
            get { return Settings.GetValueOrDefault(nameof(EnableStocktakeBarcodeAssociation), true, null); }
            set { Settings.AddOrUpdateValue(nameof(EnableStocktakeBarcodeAssociation), value); }
        }

        /// <summary>
        /// DateTime.MinValue marks a date that was never saved, so readers can compare against it
        /// directly.
        /// </summary>
        public DateTime DownloadedDate
        {
            get { return Settings.GetValueOrDefault(nameof(DownloadedDate), DateTime.MinValue, null); }
            set { Settings.AddOrUpdateValue(nameof(DownloadedDate), value); }
        }

        public DateTime DismissedDownloadedDatePrompt
        {
            get { return Settings.GetValueOrDefault(nameof(DismissedDownloadedDatePrompt), DateTime.MinValue, null); }
            set { Settings.AddOrUpdateValue(nameof(DismissedDownloadedDatePrompt), value); }
        }

        public bool CustomiseMainMenu
        {
            get { return Settings.GetValueOrDefault(nameof(CustomiseMainMenu), false, null); }
            set { Settings.AddOrUpdateValue(nameof(CustomiseMainMenu), value); }
        }

        public bool PrintBatchBuild
        {
            get { return Settings.GetValueOrDefault(nameof(PrintBatchBuild), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PrintBatchBuild), value); }
        }

        public bool PrintBatchProductionMethod
        {
            get { return Settings.GetValueOrDefault(nameof(PrintBatchProductionMethod), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PrintBatchProductionMethod), value); }
        }

        public bool PrintPickSlip
        {
            get { return Settings.GetValueOrDefault(nameof(PrintPickSlip), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PrintPickSlip), value); }
        }

        public bool OrderPickingCreateNewTransactions
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingCreateNewTransactions), true, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingCreateNewTransactions), value); }
        }

        public bool OrderPickingAllowManualPicking
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingAllowManualPicking), true, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingAllowManualPicking), value); }
        }

        public bool OrderPickingAllowSearchingExternalSerial
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingAllowSearchingExternalSerial), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingAllowSearchingExternalSerial), value); }
        }

        /// <summary>
        /// Reads 365 until an offset is saved.
        /// </summary>
        public int PurchaseOrderFrozenExpiryOffset
        {
            get { return Settings.GetValueOrDefault(nameof(PurchaseOrderFrozenExpiryOffset), 365, null); }
            set { Settings.AddOrUpdateValue(nameof(PurchaseOrderFrozenExpiryOffset), value); }
        }

        public bool EnableIndividualTemp
        {
            get { return Settings.GetValueOrDefault(nameof(EnableIndividualTemp), false, null); }
            set { Settings.AddOrUpdateValue(nameof(EnableIndividualTemp), value); }
        }

        public bool EnableIndividualBatch
        {
            get { return Settings.GetValueOrDefault(nameof(EnableIndividualBatch), false, null); }
            set { Settings.AddOrUpdateValue(nameof(EnableIndividualBatch), value); }
        }

        public bool PlUStocktakeByLocationAllowSelectLocation
        {
            get { return Settings.GetValueOrDefault(nameof(PlUStocktakeByLocationAllowSelectLocation), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PlUStocktakeByLocationAllowSelectLocation), value); }
        }

        public bool EnableOrderItemNoteToBackOrder
        {
            get { return Settings.GetValueOrDefault(nameof(EnableOrderItemNoteToBackOrder), false, null); }
            set { Settings.AddOrUpdateValue(nameof(EnableOrderItemNoteToBackOrder), value); }
        }

        /// <summary>
        /// SQLite insert behaviour flag, false until saved.
        /// </summary>
        public bool SQLiteInsertOnlyNew
        {
            get { return Settings.GetValueOrDefault(nameof(SQLiteInsertOnlyNew), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SQLiteInsertOnlyNew), value); }
        }

        /// <summary>
        /// Defaults to true, unlike the neighbouring non-traceable flags.
        /// </summary>
        public bool NonTraceablePerTransactionIncrementCartonCount
        {
            get { return Settings.GetValueOrDefault(nameof(NonTraceablePerTransactionIncrementCartonCount), true, null); }
            set { Settings.AddOrUpdateValue(nameof(NonTraceablePerTransactionIncrementCartonCount), value); }
        }

        /// <summary>
        /// The key is nameof(ProductLocation), the type name "ProductLocation", not the property
        /// name. It uses the same JSON round trip as Operator: an empty value gives null, and a
        /// returned object must be assigned back for edits to be kept.
        /// </summary>
        public ProductLocation OrderProductLocation
        {
            get
            {
                string strProdLoc = Settings.GetValueOrDefault(nameof(ProductLocation), string.Empty, null);
                if (strProdLoc == string.Empty)
                    return null;
                return JsonConvert.DeserializeObject<ProductLocation>(strProdLoc);
            }
            set
            {
                string strProdLoc = JsonConvert.SerializeObject(value);
                Settings.AddOrUpdateValue(nameof(ProductLocation), strProdLoc);
            }
        }

        /// <summary>
        /// Keyed by the type name "OrdersLocation", with the same null-on-empty and assign-back
        /// rules as OrderProductLocation.
        /// </summary>
        public OrdersLocation OrderLocation
        {
            get
            {
                string strOrdLoc = Settings.GetValueOrDefault(nameof(OrdersLocation), string.Empty, null);
                if (strOrdLoc == string.Empty)
                    return null;
                return JsonConvert.DeserializeObject<OrdersLocation>(strOrdLoc);
            }
            set
            {
                string strOrdLoc = JsonConvert.SerializeObject(value);
                Settings.AddOrUpdateValue(nameof(OrdersLocation), strOrdLoc);
            }
        }

        public bool UseProductLocation
        {
            get { return Settings.GetValueOrDefault(nameof(UseProductLocation), true, null); }
            set { Settings.AddOrUpdateValue(nameof(UseProductLocation), value); }
        }

        public bool OrderPickingShowSizeInDescription
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingShowSizeInDescription), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingShowSizeInDescription), value); }
        }

        public bool OrderPickingAdjustQtyMakeFocus
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingAdjustQtyMakeFocus), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingAdjustQtyMakeFocus), value); }
        }

        public bool UploadFullStocktake
        {
            get { return Settings.GetValueOrDefault(nameof(UploadFullStocktake), false, null); }
            set { Settings.AddOrUpdateValue(nameof(UploadFullStocktake), value); }
        }

        /// <summary>
        /// Reads "PCS" until a prefix is saved.
        /// </summary>
        public string PurchaseOrderPrefix
        {
            get { return Settings.GetValueOrDefault(nameof(PurchaseOrderPrefix), "PCS", null); }
            set { Settings.AddOrUpdateValue(nameof(PurchaseOrderPrefix), value); }
        }

        public bool GenerateDummySerialNo
        {
            get { return Settings.GetValueOrDefault(nameof(GenerateDummySerialNo), false, null); }
            set { Settings.AddOrUpdateValue(nameof(GenerateDummySerialNo), value); }
        }

        public bool CompareAllDataWithInternalSerial
        {
            get { return Settings.GetValueOrDefault(nameof(CompareAllDataWithInternalSerial), false, null); }
            set { Settings.AddOrUpdateValue(nameof(CompareAllDataWithInternalSerial), value); }
        }

        public bool SubOpCreateTransactions
        {
            get { return Settings.GetValueOrDefault(nameof(SubOpCreateTransactions), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SubOpCreateTransactions), value); }
        }

        public bool DisableEnableScanner
        {
            get { return Settings.GetValueOrDefault(nameof(DisableEnableScanner), false, null); }
            set { Settings.AddOrUpdateValue(nameof(DisableEnableScanner), value); }
        }

        public bool PalletLocationSiteEnabled
        {
            get { return Settings.GetValueOrDefault(nameof(PalletLocationSiteEnabled), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PalletLocationSiteEnabled), value); }
        }

        public bool EnableContainerManagement
        {
            get { return Settings.GetValueOrDefault(nameof(EnableContainerManagement), false, null); }
            set { Settings.AddOrUpdateValue(nameof(EnableContainerManagement), value); }
        }

        /// <summary>
        /// A single stored string; any splitting into separate codes is up to the reader.
        /// </summary>
        public string ContainerCodes
        {
            get { return Settings.GetValueOrDefault(nameof(ContainerCodes), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(ContainerCodes), value); }
        }

        public bool OrderPickingNonTraceableProductLocationMatch
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableProductLocationMatch), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableProductLocationMatch), value); }
        }

        public bool OrderPickingNonTraceableNoStockListing
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableNoStockListing), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableNoStockListing), value); }
        }

        public bool OrderPickingNonTraceableForceStock
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableForceStock), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableForceStock), value); }
        }

        /// <summary>
        /// Starts at 1000 when unset. This class only stores the number, so incrementing it and
        /// saving it back is left to the caller.
        /// </summary>
        public int PurchaseOrderAutoIncrementNo
        {
            get { return Settings.GetValueOrDefault(nameof(PurchaseOrderAutoIncrementNo), 1000, null); }
            set { Settings.AddOrUpdateValue(nameof(PurchaseOrderAutoIncrementNo), value); }
        }

        public bool POProductLocationOverride
        {
            get { return Settings.GetValueOrDefault(nameof(POProductLocationOverride), false, null); }
            set { Settings.AddOrUpdateValue(nameof(POProductLocationOverride), value); }
        }

        public bool OrderPickingNonTraceableOrderedQty
        {
            get { return Settings.GetValueOrDefault(nameof(OrderPickingNonTraceableOrderedQty), false, null); }
            set { Settings.AddOrUpdateValue(nameof(OrderPickingNonTraceableOrderedQty), value); }
        }

        public bool ValidationNonTraceableOrderedQty
        {
            get { return Settings.GetValueOrDefault(nameof(ValidationNonTraceableOrderedQty), false, null); }
            set { Settings.AddOrUpdateValue(nameof(ValidationNonTraceableOrderedQty), value); }
        }

        public bool ValidationShowCustomer
        {
            get { return Settings.GetValueOrDefault(nameof(ValidationShowCustomer), false, null); }
            set { Settings.AddOrUpdateValue(nameof(ValidationShowCustomer), value); }
        }

        public bool CheckpointLoggingActive
        {
            get { return Settings.GetValueOrDefault(nameof(CheckpointLoggingActive), false, null); }
            set { Settings.AddOrUpdateValue(nameof(CheckpointLoggingActive), value); }
        }

        public bool DeliveryValidationShowAllOrders
        {
            get { return Settings.GetValueOrDefault(nameof(DeliveryValidationShowAllOrders), false, null); }
            set { Settings.AddOrUpdateValue(nameof(DeliveryValidationShowAllOrders), value); }
        }

        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool TranslateUPCAToEAN13
        {
            get { return Settings.GetValueOrDefault(nameof(TranslateUPCAToEAN13), true, null); }
            set { Settings.AddOrUpdateValue(nameof(TranslateUPCAToEAN13), value); }
        }

        public bool SiteTransferEnabled
        {
            get { return Settings.GetValueOrDefault(nameof(SiteTransferEnabled), false, null); }
            set { Settings.AddOrUpdateValue(nameof(SiteTransferEnabled), value); }
        }

        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool IsSingleProductStocktake
        {
            get { return Settings.GetValueOrDefault(nameof(IsSingleProductStocktake), true, null); }
            set { Settings.AddOrUpdateValue(nameof(IsSingleProductStocktake), value); }
        }

        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool BatchInGS1128KillLogic
        {
            get { return Settings.GetValueOrDefault(nameof(BatchInGS1128KillLogic), true, null); }
            set { Settings.AddOrUpdateValue(nameof(BatchInGS1128KillLogic), value); }
        }

        /// <summary>
        /// Mobile web service address and key, empty until saved.
        /// </summary>
        public string PCSMobileWebServiceUrl
        {
            get { return Settings.GetValueOrDefault(nameof(PCSMobileWebServiceUrl), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(PCSMobileWebServiceUrl), value); }
        }

        public string PCSMobileWebServiceApiKey
        {
            get { return Settings.GetValueOrDefault(nameof(PCSMobileWebServiceApiKey), string.Empty, null); }
            set { Settings.AddOrUpdateValue(nameof(PCSMobileWebServiceApiKey), value); }
        }

        /// <summary>
        /// Reads -1 until a vehicle ID is saved, matching the printer ID defaults.
        /// </summary>
        public int ProofOfDeliveryDefaultVehicleID
        {
            get { return Settings.GetValueOrDefault(nameof(ProofOfDeliveryDefaultVehicleID), -1, null); }
            set { Settings.AddOrUpdateValue(nameof(ProofOfDeliveryDefaultVehicleID), value); }
        }

        public bool PurchaseOrderPromptPackageOffset
        {
            get { return Settings.GetValueOrDefault(nameof(PurchaseOrderPromptPackageOffset), false, null); }
            set { Settings.AddOrUpdateValue(nameof(PurchaseOrderPromptPackageOffset), value); }
        }

        public bool NoHardwareScanner
        {
            get { return Settings.GetValueOrDefault(nameof(NoHardwareScanner), false, null); }
            set { Settings.AddOrUpdateValue(nameof(NoHardwareScanner), value); }
        }

        public bool PCSOrderPickingAutoCartonCount
        {
            get { return Settings.GetValueOrDefault(nameof(PCSOrderPickingAutoCartonCount), true, null); }
            set { Settings.AddOrUpdateValue(nameof(PCSOrderPickingAutoCartonCount), value); }
        }

        /// <summary>
        /// The key is this exact spelling of the property name, so renaming the property changes
        /// the key.
        /// </summary>
        public bool GoodsRecievedBlankRecieval
        {
            get { return Settings.GetValueOrDefault(nameof(GoodsRecievedBlankRecieval), false, null); }
            set { Settings.AddOrUpdateValue(nameof(GoodsRecievedBlankRecieval), value); }
        }

        public bool AllowPalletBuildEditManually
        {
            get { return Settings.GetValueOrDefault(nameof(AllowPalletBuildEditManually), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowPalletBuildEditManually), value); }
        }

        public bool AllowProductFamilyScan
        {
            get { return Settings.GetValueOrDefault(nameof(AllowProductFamilyScan), false, null); }
            set { Settings.AddOrUpdateValue(nameof(AllowProductFamilyScan), value); }
        }

        /// <summary>
        /// Replaces rather than appends, so SqliteErrors holds only the latest error. The text is
        /// the message, then blank-line-separated DateTime, Error and StackTrace sections, with the
        /// time in the current culture's default format. ex must not be null, since its Message is
        /// read before anything is stored.
        /// </summary>
        public void LogSqliteError(Exception ex, string strMsg)
        {
            SqliteErrors = string.Format("{0}" +
                                        "\n\nDateTime: {1}" +
                                        "\n\nError: {2}" +
                                        "\n\nStackTrace: {3}",
                                        strMsg, DateTime.Now, ex.Message, ex.StackTrace);
        }

        //EVENT LOGGING
        public List<EventLog> EventLogs
        {
            // Decodes the whole stored list on every read. Missing or blank text gives a new empty
            // list, not null.
            get
            {
                var eventsJson = Settings.GetValueOrDefault(nameof(EventLogs), string.Empty, null);

                if (string.IsNullOrWhiteSpace(eventsJson))
                    return new List<EventLog>();

                // The list returned is a fresh object, so adding to it has no effect until it is
                // assigned back, as LogEvent does.
                return JsonConvert.DeserializeObject<List<EventLog>>(eventsJson);
            }
            set
            {
                // Serializes and rewrites the full list each time. Assigning null stores "null",
                // which the getter then turns into null rather than an empty list, so clear the
                // log by assigning an empty list.
                var eventsJson = JsonConvert.SerializeObject(value);
                Settings.AddOrUpdateValue(nameof(EventLogs), eventsJson);
            }
        }

        /// <summary>
        /// A second view of the same EventLogs key, with elements left as Json.NET's generic
        /// objects (JSON objects become JObject) instead of EventLog. Writing through either
        /// property replaces what the other reads. Both appear in Backup output and both setters
        /// run in Load, so whichever the parser reaches later decides the stored log.
        /// </summary>
        public List<object> EventLogObjects
        {
            get
            {
                var eventsJson = Settings.GetValueOrDefault(nameof(EventLogs), string.Empty, null);

                if (string.IsNullOrWhiteSpace(eventsJson))
                    return new List<object>();

                return JsonConvert.DeserializeObject<List<object>>(eventsJson);
            }
            set
            {
                var eventsJson = JsonConvert.SerializeObject(value);
                Settings.AddOrUpdateValue(nameof(EventLogs), eventsJson);
            }
        }

        /// <summary>
        /// Read-modify-write: loads the full list, appends one entry stamped with the current time
        /// and stores the whole list again. The cost grows with the log length, and only
        /// ClearEventLogs shrinks it.
        /// </summary>
        public void LogEvent(string strEvent)
        {
            var logs = EventLogs;

            logs.Add(new EventLog(strEvent));

            EventLogs = logs;
        }

        /// <summary>
        /// Stores an empty list, which is serialized as "[]".
        /// </summary>
        public void ClearEventLogs(string strEvent)
        {
            EventLogs = new List<EventLog>();
        }

        /// <summary>
        /// One log entry, serialized as a Timestamp and Event pair inside the EventLogs JSON array.
        /// </summary>
        public class EventLog
        {
            /// <summary>
            /// Both this initializer and the constructor set DateTime.Now, so a new entry carries
            /// its creation time.
            /// </summary>
            public DateTime Timestamp { get; set; } = DateTime.Now;
            public string Event { get; set; } = string.Empty;
            /// <summary>
            /// As the only constructor, this is also the one Json.NET uses when reading entries
            /// back. The JSON has no strEvent field, so the parameter gets null, and the stored
            /// Timestamp and Event are then assigned over the constructor's values.
            /// </summary>
            public EventLog(string strEvent)
            {
                Timestamp = DateTime.Now;
                Event = strEvent;
            }
        }
    }
}
