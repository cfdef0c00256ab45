/*
 * Backs a page where the user picks a vehicle and a date, sees the deliveries recorded for that
 * pair, and opens a validation page for one of them. Init loads vehicles from the local database
 * and selects the first one. It then opens two SQL Server connections and adds any missing
 * nullable columns to the Delivery and TRANSACTION tables. PopulateDeliveries reads
 * SelectedVehicle and SelectedDate and replaces Deliveries with rows from the SMS database. Init
 * does not call it, so Deliveries stays empty until it is invoked. SelectDeliveryCommand passes
 * SelectedDelivery as init data to OrderDeliveryValidatePageModel.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public class OrderDeliveryValidationPageModel : BasePageModel
    {
        /// <summary>
        /// The setter replaces the whole list and raises the change, so adding items to the
        /// existing list in place would not refresh bound views.
        /// </summary>
        private List<Vehicle> m_lstVehicles = new List<Vehicle>();
        public List<Vehicle> Vehicles
        {
            get { return m_lstVehicles; }
            set
            {
                m_lstVehicles = value;
                RaisePropertyChanged(nameof(Vehicles));
            }
        }

        private Vehicle m_vSelectedVehicle;
        public Vehicle SelectedVehicle
        {
            get { return m_vSelectedVehicle; }
            set
            {
                m_vSelectedVehicle = value;
                RaisePropertyChanged(nameof(SelectedVehicle));
            }
        }

        /// <summary>
        /// Starts as the date and time when the page model is constructed.
        /// </summary>
        private DateTime m_dtSelectedDate = DateTime.Now;
        public DateTime SelectedDate
        {
            get { return m_dtSelectedDate; }
            set
            {
                m_dtSelectedDate = value;
                RaisePropertyChanged(nameof(SelectedDate));
            }
        }

        private List<SMSDelivery> m_lstDeliveries = new List<SMSDelivery>();
        public List<SMSDelivery> Deliveries
        {
            get { return m_lstDeliveries; }
            set
            {
                m_lstDeliveries = value;
                RaisePropertyChanged(nameof(Deliveries));
            }
        }

        private SMSDelivery m_dSelectedDelivery;
        public SMSDelivery SelectedDelivery
        {
            get { return m_dSelectedDelivery; }
            set
            {
                m_dSelectedDelivery = value;
                RaisePropertyChanged(nameof(SelectedDelivery));
            }
        }

        /// <summary>
        /// Cleared by SelectDelivery while navigation runs, so repeated taps cannot push the next
        /// page twice.
        /// </summary>
        bool m_blnSelectDeliveryCommandCanExecute = true;
        public Command SelectDeliveryCommand { get; }

        public OrderDeliveryValidationPageModel()
        {

            SelectDeliveryCommand = new Command(SelectDelivery,
            () =>
            {
                return m_blnSelectDeliveryCommandCanExecute;
            });
        }

        private async void SelectDelivery()
        {
            // The command is disabled before the first await, so a second tap during the push
            // finds CanExecute false.
            m_blnSelectDeliveryCommandCanExecute = false;
            SelectDeliveryCommand.ChangeCanExecute();
            try
            {
                if (SelectedDelivery == null)
                {
                    // A missing selection is raised as an exception so that the catch below
                    // handles it the same way as a navigation failure.
                    throw new AlertException("Delivery is not selected!");
                }

                await CoreMethods.PushPageModel<OrderDeliveryValidatePageModel>(SelectedDelivery);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                // Re-enabling in finally matters because a failed push or a missing selection
                // would otherwise leave the command disabled for the rest of the page's life.
                m_blnSelectDeliveryCommandCanExecute = true;
                SelectDeliveryCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// This is async void, so callers cannot await it. Vehicles may still be empty when the
        /// page first shows. The loading screen is started before base.Init runs.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
                Vehicles = await App.Database.GetVehicles();
                // With no vehicles, SelectedVehicle stays null, and PopulateDeliveries then sets
                // an empty list.
                if (Vehicles.Count > 0)
                {
                    SelectedVehicle = Vehicles[0];
                }

                // Each column is added only after its existence check fails, so later runs of Init
                // leave the schema unchanged. The new columns are nullable, so existing rows need
                // no values.
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();
                    try
                    {
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryLocation"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryLocation", "VARCHAR(300)", "NULL");
                        }
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTransportCompany"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTransportCompany", "VARCHAR(300)", "NULL");
                        }
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTemp"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTemp", "DECIMAL(10,4)", "NULL");
                        }
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "Delivery", "fldDeliveryTrailerHygieneSatisfactory"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "Delivery", "fldDeliveryTrailerHygieneSatisfactory", "BIT", "NULL");
                        }
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }

                // This connection uses the main connection string rather than the SMS one. The
                // table is checked by its bare name but altered as [TRANSACTION], because
                // TRANSACTION is a reserved word in T-SQL.
                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnectionSMS.OpenAsync();
                    try
                    {
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryValidatedDate"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryValidatedDate", "DATETIME", "NULL");
                        }
                        if (!DBSQLGeneral.CheckColumnExists(scConnectionSMS, "TRANSACTION", "fldTransactionDeliveryValidatedOrderID"))
                        {
                            DBSQLGeneral.AddColumn(scConnectionSMS, "[TRANSACTION]", "fldTransactionDeliveryValidatedOrderID", "INT", "NULL");
                        }
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure at any earlier step skips every later step, including the schema
                // changes. The finally block still closes the loading screen.
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public async Task PopulateDeliveries()
        {
            try
            {
                if (SelectedVehicle != null)
                {
                    // SelectedDate is read before the connection opens, so a date change during
                    // the await does not alter this query.
                    DateTime dtSelectedDate = SelectedDate;

                    using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                    {
                        await scConnectionSMS.OpenAsync();
                        try
                        {
                            Deliveries = await DBSQLSMSDelivery.GetDeliveriesAsync(scConnectionSMS, SelectedVehicle.VehicleID, dtSelectedDate);
                        }
                        finally
                        {
                            scConnectionSMS.Close();
                        }
                    }
                }
                else
                {
                    // Clearing the list when no vehicle is selected keeps the previous vehicle's
                    // deliveries from staying on screen.
                    Deliveries = new List<SMSDelivery>();
                }
            }
            catch (Exception ex)
            {
                // If the query fails, Deliveries keeps whatever it held before the call.
                await ManageExceptions(ex, "", false);
            }
        }
    }
}
