/*
 * Page model that loads the containers of one order into a DataTable and writes them back in a
 * single transaction. Init receives the order ID and reads the configured container codes from the
 * local database. It then fetches the matching rows through the container logic helper, which
 * takes two connection strings. The view binds to OrderContainers and works on that table.
 * CommitCommand then hands that same table, together with the order ID stored by Init, to the
 * helper's commit routine. Init therefore has to run before Commit.
 */
using System;
using System.Data;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Containers
{
    public class SelectOrderContainerPageModel : ViewModels.BasePageModel
    {
        #region "Fields"
        /// <summary>
        /// Stays -1 until Init receives an int, and -1 also stops any loading.
        /// </summary>
        private int m_intOrderID = -1;
        private string m_strContainerCodes = string.Empty;
        private DataTable m_dtOrderContainers = new DataTable();
        #endregion

        #region "Properties"
        #region "Lists"
        public DataTable OrderContainers
        {
            get { return m_dtOrderContainers; }
            set
            {
                m_dtOrderContainers = value;
                RaisePropertyChanged("OrderContainers");
            }
        }
        #endregion
        #endregion

        #region "Constructors"
        public SelectOrderContainerPageModel()
        {
            CommitCommand = new Command(Commit);
        }
        #endregion

        #region "Commands"
        public Command CommitCommand { get; }
        #endregion
        #region "Public Functions"
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                if (initData is int)
                {
                    m_intOrderID = (int)initData;
                    m_strContainerCodes = App.Database.GetConfigValue("ContainerCodes", string.Empty);
                    // Rows are loaded only when both checks pass: a non-negative ID and a
                    // non-empty container code setting. Otherwise OrderContainers keeps the empty
                    // table created with the field.
                    if (m_intOrderID > -1 && !m_strContainerCodes.IsEmpty())
                    {
                        OrderContainers = await Helpers.Container_Logic.Container.GetOrderContainersAsync(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.SQLSMSConnectionString,
                                                                                                   m_intOrderID, m_strContainerCodes);
                    }
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
        }
        #endregion
        #region "Private Functions"
        private async void Commit()
        {
            try
            {
                using (var scConnection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                {
                    await scConnection.OpenAsync();
                    // The transaction is committed only if CommitAsync returns without throwing.
                    // On an exception the error is passed to ManageExceptions first, and the
                    // transaction is rolled back after that.
                    using (var stTransaction = new SqlTransaction(scConnection))
                    {
                        try
                        {
                            await Helpers.Container_Logic.Container.CommitAsync(scConnection, stTransaction, OrderContainers, m_intOrderID);
                            stTransaction.Commit();
                        }
                        catch (Exception e)
                        {
                            await ManageExceptions(e);
                            stTransaction.Rollback();
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
        }
        #endregion
    }
}
