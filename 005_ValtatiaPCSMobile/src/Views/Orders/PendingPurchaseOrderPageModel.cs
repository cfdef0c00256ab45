/*
 * Shows the orders saved in the local database and lets the user open one, start a new one or
 * delete one. The list is reloaded from the database each time the view appears. Each of the three
 * commands turns off its own can-execute flag while it runs and turns it back on in finally, so a
 * bound control stays disabled until that run ends. Failures in every command go to
 * ManageExceptions. Select hands the chosen SavedOrder to NewPurchaseOrderPageModel, while New
 * hands it true.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Plugin.Settings;
using System;
using System.Collections.Generic;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Orders {
    public class PendingPurchaseOrderPageModel : BasePageModel {
        /// <summary>
        /// The whole collection is replaced on each load rather than refilled, so the setter raises
        /// SavedOrders to make bindings pick up the new instance.
        /// </summary>
        ObservableRangeCollection<SavedOrder> m_lstSavedOrders = new ObservableRangeCollection<SavedOrder>();
        public ObservableRangeCollection<SavedOrder> SavedOrders {
            get { return m_lstSavedOrders; }
            set { m_lstSavedOrders = value; RaisePropertyChanged("SavedOrders"); }
        }

        SavedOrder m_soSelectedOrder;
        public SavedOrder SelectedOrder {
            get { return m_soSelectedOrder; }
            set { m_soSelectedOrder = value; RaisePropertyChanged("SelectedOrder"); }
        }

        bool m_blnSelectCommandCanExecute = true;
        public Command SelectCommand { get; }
        async void Select() {
            // Setting the flag alone changes nothing on screen; ChangeCanExecute makes the Command
            // query the predicate again and disable the bound control.
            m_blnSelectCommandCanExecute = false;
            SelectCommand.ChangeCanExecute();
            try {
                // With no selection, the AlertException goes through the same catch, so the check
                // ends in ManageExceptions like any other failure.
                if (SelectedOrder == null)
                    throw new AlertException("Order not selected!");

                await CoreMethods.PushPageModel<NewPurchaseOrderPageModel>(SelectedOrder);
            } catch (Exception ex) { await ManageExceptions(ex, "", true); } finally {
                m_blnSelectCommandCanExecute = true;
                SelectCommand.ChangeCanExecute();
            }
        }

        bool m_blnNewCommandCanExecute = true;
        public Command NewCommand { get; }
        async void New() {
            m_blnNewCommandCanExecute = false;
            NewCommand.ChangeCanExecute();
            try {
                await CoreMethods.PushPageModel<NewPurchaseOrderPageModel>(true);
            } catch (Exception ex) { await ManageExceptions(ex, "", true); } finally {
                m_blnNewCommandCanExecute = true;
                NewCommand.ChangeCanExecute();
            }
        }

        bool m_blnDeleteCommandCanExecute = true;
        public Command DeleteCommand { get; }
        async void Delete() {
            m_blnDeleteCommandCanExecute = false;
            DeleteCommand.ChangeCanExecute();
            try {
                if (SelectedOrder == null)
                    throw new AlertException("Order not selected!");

                // The order is kept in a local so that both deletes and the removal act on the
                // same order, even if SelectedOrder changes during the awaits.
                SavedOrder soOrder = SelectedOrder;
                // The details are deleted before the order row. If either call throws, Remove is
                // skipped and the order stays in the list.
                await App.Database.DeleteSavedOrderDetails(soOrder.SavedOrderID);
                await App.Database.DeleteSavedOrders(soOrder.SavedOrderID);

                SavedOrders.Remove(soOrder);
            } catch (Exception ex) { await ManageExceptions(ex, "", true); } finally {
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();
            }
        }

        public PendingPurchaseOrderPageModel() {
            SelectCommand = new Command(Select, () => m_blnSelectCommandCanExecute);
            NewCommand = new Command(New, () => m_blnNewCommandCanExecute);
            DeleteCommand = new Command(Delete, () => m_blnDeleteCommandCanExecute);
        }

        protected override async void ViewIsAppearing(object sender, EventArgs e) {
            base.ViewIsAppearing(sender, e);

            await ScreenLoading("Loading...");
            try {
                // This runs on every appearance, so coming back from the order page shows the
                // current saved orders.
                List<SavedOrder> lstSavedOrder = await App.Database.GetSavedOrders(false);
                SavedOrders = new ObservableRangeCollection<SavedOrder>(lstSavedOrder);
            } catch (Exception ex) { await ManageExceptions(ex, "", false); } finally { ScreenFinished(); }
        }
    }
}
