/*
 * Loads pick orders from the SQL SMS database for a date range and truck run, filters them by
 * search text, and opens the chosen order on the details page. Init must run first. It makes sure
 * the ValidateOrders table exists, then SetConfigsAsync fills the lock seconds and sub-group text
 * that later steps read. After that the product location, run and sub-group pickers are filled,
 * each with its first entry preselected. GetOrders replaces OrderList and points OrderSearchList
 * at that same collection, while SortOrders runs on every SearchText change, swaps OrderSearchList
 * for a filtered copy and refreshes the RecordNumber count. SelectOrderAsync writes the chosen
 * product location onto the order before passing it to the details page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class ValidateSMSOrdersPageModel : BasePageModel
    {
        private bool m_blnIsPopup;
        private Entry m_objSelectedEntry;
        private ObservableRangeCollection<SMSOrder> m_lstOrderList = new ObservableRangeCollection<SMSOrder>();
        private ObservableRangeCollection<SMSOrder> m_lstOrderSearchList = new ObservableRangeCollection<SMSOrder>();
        private SMSOrder m_objSelectedOrder;
        private DateTime m_dteStartDate = DateTime.Now;
        private DateTime m_dteEndDate = DateTime.Now;
        /// <summary>
        /// GetOrders and SortOrders rewrite this label in the same "Company: (n)" form, where n is
        /// the count of OrderSearchList.
        /// </summary>
        private string m_strRecordNumber = "Company: (0)";
        private string m_strSearchText = "";
        private List<ProductLocation> m_lstProductLocations = new List<ProductLocation>();
        private ProductLocation m_objSelectedProductLocation;
        private List<int> m_lstCompanyRuns = new List<int>();
        private int m_intSelectedCompanyRun = 0;
        private List<string> m_lstSubGroups = new List<string>();
        private string m_strSelectedSubGroup;
        /// <summary>
        /// Passed to the order query in GetOrders; it stays 60 until SetConfigsAsync replaces it
        /// with the stored config value.
        /// </summary>
        private int m_intDefaultOrderLockSeconds = 60;
        /// <summary>
        /// Filled by SetConfigsAsync; Init only loads SubGroups when this text parses as a number.
        /// </summary>
        private string m_strBoningRoomSubGroupCustomText;

        public bool IsPopup
        {
            get => m_blnIsPopup;
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }

        public Entry SelectedEntry
        {
            get => m_objSelectedEntry;
            set
            {
                m_objSelectedEntry = value;
                RaisePropertyChanged(nameof(SelectedEntry));
            }
        }

        public ObservableRangeCollection<SMSOrder> OrderList
        {
            get => m_lstOrderList;
            set
            {
                m_lstOrderList = value;
                RaisePropertyChanged(nameof(OrderList));
            }
        }

        public ObservableRangeCollection<SMSOrder> OrderSearchList
        {
            get => m_lstOrderSearchList;
            set
            {
                m_lstOrderSearchList = value;
                RaisePropertyChanged(nameof(OrderSearchList));
            }
        }

        public SMSOrder SelectedOrder
        {
            get => m_objSelectedOrder;
            set
            {
                m_objSelectedOrder = value;
                RaisePropertyChanged(nameof(SelectedOrder));
            }
        }

        public DateTime StartDate
        {
            get => m_dteStartDate;
            set
            {
                m_dteStartDate = value;
                RaisePropertyChanged(nameof(StartDate));
            }
        }

        public DateTime EndDate
        {
            get => m_dteEndDate;
            set
            {
                m_dteEndDate = value;
                RaisePropertyChanged(nameof(EndDate));
            }
        }

        public string RecordNumber
        {
            get => m_strRecordNumber;
            set
            {
                m_strRecordNumber = value;
                RaisePropertyChanged(nameof(RecordNumber));
            }
        }

        public string SearchText
        {
            get => m_strSearchText;
            set
            {
                m_strSearchText = value;
                // Filtering runs before the change is raised, so OrderSearchList and RecordNumber
                // already match the new text. Setting null makes SortOrders throw on ToUpper;
                // ManageExceptions reports it and the list stays as it was.
                SortOrders();
                RaisePropertyChanged(nameof(SearchText));
            }
        }

        public List<ProductLocation> ProductLocations
        {
            get => m_lstProductLocations;
            set
            {
                m_lstProductLocations = value;
                RaisePropertyChanged(nameof(ProductLocations));
            }
        }

        public ProductLocation SelectedProductLocation
        {
            get => m_objSelectedProductLocation;
            set
            {
                m_objSelectedProductLocation = value;
                RaisePropertyChanged(nameof(SelectedProductLocation));
            }
        }

        public List<int> CompanyRuns
        {
            get => m_lstCompanyRuns;
            set
            {
                m_lstCompanyRuns = value;
                RaisePropertyChanged(nameof(CompanyRuns));
            }
        }

        public int SelectedCompanyRun
        {
            get => m_intSelectedCompanyRun;
            set
            {
                m_intSelectedCompanyRun = value;
                RaisePropertyChanged(nameof(SelectedCompanyRun));
            }
        }

        public List<string> SubGroups
        {
            get => m_lstSubGroups;
            set
            {
                m_lstSubGroups = value;
                RaisePropertyChanged(nameof(SubGroups));
            }
        }

        public string SelectedSubGroup
        {
            get => m_strSelectedSubGroup;
            set
            {
                m_strSelectedSubGroup = value;
                RaisePropertyChanged(nameof(SelectedSubGroup));
            }
        }

        public int DefaultOrderLockSeconds
        {
            get => m_intDefaultOrderLockSeconds;
            set
            {
                m_intDefaultOrderLockSeconds = value;
                RaisePropertyChanged(nameof(DefaultOrderLockSeconds));
            }
        }

        public string BoningRoomSubGroupCustomText
        {
            get => m_strBoningRoomSubGroupCustomText;
            set
            {
                m_strBoningRoomSubGroupCustomText = value;
                RaisePropertyChanged(nameof(BoningRoomSubGroupCustomText));
            }
        }

        /// <summary>
        /// Reads two settings from the local App.Database. A missing setting is created with its
        /// default value, inserted through the SQL helpers, and then used anyway.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            SMSConfig SMSConfig = App.Database.GetSMSConfig("DefaultOrderLockSeconds");
            if (SMSConfig == null)
            {
                SMSConfig = new SMSConfig
                {
                    ConfigKey = "DefaultOrderLockSeconds",
                    ConfigValue = "60"
                };
                // A result below 1 shows an error but does not stop the method, and the default
                // "60" is still applied below.
                if (await DBSQLSMSConfig.InsertSMSConfigAsync(MyDeclaration.SQLSMSConnectionString, SMSConfig) < 1)
                    await Error("Error", "SMS Config table was not updated!", "OK");
            }
            DefaultOrderLockSeconds = Converters.ConvertToInteger(SMSConfig.ConfigValue);

            // Same pattern for the sub-group setting, but the insert goes through the general SQL
            // connection string rather than the SMS one.
            Config Config = App.Database.GetConfig("BoningRoomSubGroupCustomText");
            if (Config == null)
            {
                Config = new Config
                {
                    ConfigKey = "BoningRoomSubGroupCustomText",
                    ConfigValue = "1",
                    ConfigDescription = "BoningRoomSubGroupCustomText - Defines which Company Custom Text to use for the Sub Group in Picking Orders"
                };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, Config) < 1)
                    await Error("Error", "Config table was not updated!", "OK");
            }
            // Kept as text; Init tests it with IsNumeric before using it to query sub groups.
            BoningRoomSubGroupCustomText = Config.ConfigValue;
        }

        /// <summary>
        /// Uses float.TryParse with the current culture, so "1" and "1.5" count as numeric while
        /// "", null and "abc" do not.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            if (float.TryParse(s, out _))
                return true;
            return false;
        }

        /// <summary>
        /// This is async void, so callers cannot await it or catch its errors. Every exception is
        /// handled inside, and the loading screen is closed in finally on both paths.
        /// </summary>
        public async void GetOrders()
        {
            await ScreenLoading("Loading...");
            try
            {
                // The query takes the selected dates, run and lock seconds, and its rows are
                // sorted by OrderDescription before being wrapped in the collection.
                OrderList = new ObservableRangeCollection<SMSOrder>(DBSQLSMSOrder.GetPickOrdersBetweenDates(MyDeclaration.SQLSMSConnectionString, StartDate, EndDate, SelectedCompanyRun, DefaultOrderLockSeconds).OrderBy(x=>x.OrderDescription));
                // Both properties now hold the same collection. The current SearchText is not
                // reapplied and RecordNumber shows the full count until the text changes again.
                OrderSearchList = OrderList;
                RecordNumber = "Company: (" + OrderSearchList.Count + ")";
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting orders!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public async void SortOrders()
        {
            try
            {
                // Upper-casing the search makes the company name match case-insensitive. OrderNo
                // is compared as stored, so "ab12" becomes "AB12" and finds "XAB123" but not
                // "xab123". OrderID must equal the whole search, so ID 42 matches "42" but not
                // "4". A null CompanyName or OrderNo throws, and the error goes to the catch.
                string strSearch = SearchText.ToUpper();
                // A blank or whitespace search restores OrderList itself, not a copy.
                if (string.IsNullOrWhiteSpace(strSearch))
                    OrderSearchList = OrderList;
                else
                    OrderSearchList = new ObservableRangeCollection<SMSOrder>(OrderList.Where(x => x.CompanyName.ToUpper().Contains(strSearch) ||
                                                                                                    x.OrderID.ToString() == strSearch ||
                                                                                                    x.OrderNo.Contains(strSearch)).ToList());
                RecordNumber = "Company: (" + OrderSearchList.Count + ")";
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured sorting orders!", true);
            }
        }

        /// <summary>
        /// A null SelectedOrder throws on the next step and is reported through ManageExceptions,
        /// so no navigation happens.
        /// </summary>
        public async Task SelectOrderAsync()
        {
            await ScreenLoading("Loading...");
            try
            {
                // The location is written onto the order object that OrderList also holds, so the
                // details page receives it inside its init data.
                SelectedOrder.ProductLocation = SelectedProductLocation;
                await CoreMethods.PushPageModel<ValidateSMSOrderDetailsPageModel>(SelectedOrder);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured selecting an order!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                // The table is created only when it is missing. A create result below 1 is
                // accepted if the table exists afterwards; otherwise AlertException jumps to the
                // catch and the rest of the loading is skipped.
                if (!DBSQLGeneral.TableExists(MyDeclaration.SQLSMSConnectionString, "ValidateOrders"))
                    if (DBSQLValidateSMSOrders.CreateTable(MyDeclaration.SQLSMSConnectionString) < 1 && !DBSQLGeneral.TableExists(MyDeclaration.SQLSMSConnectionString, "ValidateOrders"))
                        throw new AlertException("Unable to create ValidateOrders Table!");
                // Must come before the IsNumeric check below, which reads
                // BoningRoomSubGroupCustomText as set here.
                await SetConfigsAsync();

                // Both dates are reset to the current moment each time the page model is
                // initialised.
                StartDate = DateTime.Now;
                EndDate = DateTime.Now;

                ProductLocations = DBSQLProductLocation.GetProductLocations(MyDeclaration.SQLSMSConnectionString);
                // An empty list leaves SelectedProductLocation null. In the same way, empty
                // CompanyRuns leaves the run at 0 and empty SubGroups leaves the sub group null.
                if (ProductLocations.Count > 0)
                    SelectedProductLocation = ProductLocations[0];

                CompanyRuns = DBSQLCompany.GetCompanyTruckRunNumbers(MyDeclaration.SQLSMSConnectionString);
                if (CompanyRuns.Count > 0)
                    SelectedCompanyRun = CompanyRuns[0];

                // A non-numeric setting skips the query and leaves SubGroups as the empty list.
                if (IsNumeric(BoningRoomSubGroupCustomText))
                {
                    SubGroups = DBSQLCompany.GetCompanySubGroups(MyDeclaration.SQLSMSConnectionString, BoningRoomSubGroupCustomText);
                    if (SubGroups.Count > 0)
                        SelectedSubGroup = SubGroups[0];
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial loading!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
    }
}
