/*
 * Backs a page for picking a freight company's orders for a chosen date, keeping the picked date
 * and company as stored config values. LoadFrieghts fills a full list from the database, and
 * Filter rebuilds the bound collection from that list on each search. Select saves the chosen
 * company and opens the validation page with it. GetConfigs reads the saved date and company back,
 * inserting empty defaults when a key is missing, and matches the company against whatever orders
 * are already loaded.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public class DeliveryFrieghtPageModel : ViewModels.BasePageModel
    {


        /// <summary>
        /// Each setter in this class raises a change notification so bound controls refresh.
        /// </summary>
        private String m_strFrieght = "";
        public String Frieght
        {
            get { return m_strFrieght; }
            set { m_strFrieght = value; RaisePropertyChanged(nameof(Frieght)); }
        }

        private DateTime m_dtSelectedDate = DateTime.Now;
        public DateTime SelectedDate
        {
            get { return m_dtSelectedDate; }
            set { m_dtSelectedDate = value; RaisePropertyChanged(nameof(SelectedDate)); }
        }

        /// <summary>
        /// Unfiltered result of the last load; Filter always starts from this list, so successive
        /// searches never narrow one another.
        /// </summary>
        List<FrieghtOrders> m_lstFrieghtOrders = new List<FrieghtOrders>();
        ObservableCollection<FrieghtOrders> m_ocFrieghtOrders = new ObservableCollection<FrieghtOrders>();
        public ObservableCollection<FrieghtOrders> FrieghtOrders
        {
            get { return m_ocFrieghtOrders; }
            set { m_ocFrieghtOrders = value; RaisePropertyChanged(nameof(FrieghtOrders)); }
        }


        FrieghtOrders m_foSelectedFrieght = null;
        public FrieghtOrders SelectedFrieght
        {
            get { return m_foSelectedFrieght; }
            set { m_foSelectedFrieght = value; RaisePropertyChanged(nameof(SelectedFrieght)); }
        }

        /// <summary>
        /// The company is matched against FrieghtOrders as it stands, so orders must already be
        /// loaded or SelectedFrieght ends up null.
        /// </summary>
        private async Task GetConfigs()
        {
            using (SqlConnection oConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await oConnection.OpenAsync();
                try
                {

                    Config config = App.Database.GetConfig("DeliveryDisplayDate");
                    if (config == null)
                    {
                        // A missing key is given the current time and inserted, so a first run
                        // shows today.
                        config = new Config()
                        {
                            ConfigKey = "DeliveryDisplayDate",
                            ConfigValue = DateTime.Now.ToString(),
                            ConfigDescription = ""
                        };
                        await Databases.SQLServer.DBSQLConfig.InsertConfigAsync(oConnection, config);
                    }

                    // The value is parsed back with Convert.ToDateTime, matching the
                    // DateTime.ToString form written here and by UpdateDeliveryDate.
                    SelectedDate = Convert.ToDateTime(config.ConfigValue);

                    config = App.Database.GetConfig("DeliveryDisplayFreight");
                    if (config == null)
                    {
                        config = new Config()
                        {
                            ConfigKey = "DeliveryDisplayFreight",
                            ConfigValue = "",
                            ConfigDescription = ""
                        };
                        await Databases.SQLServer.DBSQLConfig.InsertConfigAsync(oConnection, config);
                    }

                    
                    // Exact, case-sensitive match on the description; with no match, or with the
                    // empty default, the selection becomes null.
                    SelectedFrieght = FrieghtOrders.FirstOrDefault(o => o.FreightCompanyDescription.Equals(config.ConfigValue));
                }
                finally
                {
                    oConnection.Close();
                }
            }

        }

        public void LoadFrieghts()
        {
            // Uses the SMS connection string, not the one the config methods use.
            using (SqlConnection oConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
            {
                oConnection.Open();
                try
                {
                    m_lstFrieghtOrders = Databases.SQLServer.DBSQLXScanLog.GetFreightOrders(oConnection, SelectedDate);
                    // A new collection instance is assigned rather than refilled, so the setter's
                    // notification rebinds the list.
                    FrieghtOrders = new ObservableCollection<FrieghtOrders>(m_lstFrieghtOrders);
                }
                finally
                {
                    oConnection.Close();
                }
            }
        }

        public void Filter(string strFrieght)
        {
            // A blank or whitespace search restores every loaded order.
            if(string.IsNullOrWhiteSpace(strFrieght))
            {
                FrieghtOrders = new ObservableCollection<FrieghtOrders>(m_lstFrieghtOrders);
                return;
            }

            // Case-insensitive substring match: searching "ex" keeps a company described as
            // "Express".
            FrieghtOrders = new ObservableCollection<FrieghtOrders>(
                m_lstFrieghtOrders
                .Where(o => o.FreightCompanyDescription.ToUpper().Contains(strFrieght.ToUpper()))
                );
        }

        /// <summary>
        /// Shows a loading screen and always clears it in finally; any failure, including the
        /// missing-selection alert, goes to ManageExceptions.
        /// </summary>
        public async void Select()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (SelectedFrieght == null)
                {
                    throw new AlertException("Freight Company not selected!");
                }

                // The choice is saved before navigating so it is stored even if the push fails.
                UpdateDeliveryFreight();

                // The selected order is handed to the next page as its init data.
                await CoreMethods.PushPageModel<DeliveryValidationPageModel>(SelectedFrieght);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public void UpdateDeliveryDate()
        {
            // Stored under the same key GetConfigs reads the date from.
            Databases.SQLServer.DBSQLConfig.UpdateValue(MyDeclaration.SQLConnectionString, "DeliveryDisplayDate", SelectedDate.ToString());

        }


        public void UpdateDeliveryFreight()
        {
            // With nothing selected, the stored value is left unchanged.
            if(SelectedFrieght != null)
            {
                Databases.SQLServer.DBSQLConfig.UpdateValue(MyDeclaration.SQLConnectionString, "DeliveryDisplayFreight", SelectedFrieght.FreightCompanyDescription);
            }
            
        }



        /// <summary>
        /// Loads the orders for SelectedDate, which starts as the current time, behind a loading
        /// screen; load errors are reported through ManageExceptions.
        /// </summary>
        public async override void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
                LoadFrieghts();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }
    }
}
