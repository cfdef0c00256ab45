/*
 * Runs a delivery screen that assigns skip-bin pallets to delivery records for a chosen vehicle,
 * destination and date. When the view appears, Initial loads destinations and pallets from SQL
 * Server and vehicles from App.Database, then refreshes DeliveryPallets for DeliveryDate. A pallet
 * reaches AppendPallet in one of two ways: a scan goes through BarcodeScanned, ProcessBarcode and
 * ProcessBarcodeAsync, and a picker choice goes through SelectPallet. AppendPallet rejects a
 * pallet that is already on a delivery, inserts a row and adds it to the list. RemoveDelivery
 * deletes the row at ItemIndex after the user confirms. The scanner-busy and page-hidden flags let
 * one scan be handled at a time and block scans while the page is hidden.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class DeliveryPageModel : BasePageModel, IBarcodeListener
    {
        private string m_strPopupTitle = "Select a Vehicle";
        /// <summary>
        /// Defaults to one day after the model is built. It is stamped on each new delivery row and
        /// also filters the list that GetDeliveryList loads.
        /// </summary>
        private DateTime m_dtDeliveryDate = System.DateTime.Now.AddDays(1);
        private List<Vehicle> m_lstVehicleList = new List<Vehicle>();
        private List<DeliveryDestination> m_lstDestinationList = new List<DeliveryDestination>();
        private ObservableRangeCollection<DeliveryPallet> m_lstDeliveryPallets = new ObservableRangeCollection<DeliveryPallet>();

        /// <summary>
        /// Set while a scan is being handled or while the page is hidden. BarcodeScanned drops any
        /// barcode that arrives while it is true.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Lets a scan that finishes after the page has disappeared leave the scanner blocked
        /// instead of re-enabling it.
        /// </summary>
        private bool m_blnPageHidden;
        /// <summary>
        /// Position in DeliveryPallets of the row that DeleteDeliveryCommand removes.
        /// </summary>
        private int m_intItemIndex;

        private Picker m_pckSelectedPicker;
        private bool m_blnIsPopup;
        private Vehicle m_objSelectedVehicle;
        private DeliveryDestination m_objSelectedDestination;
        private Pallet m_objSelectedPallet;
        private List<Pallet> m_lstPalletList;
        /// <summary>
        /// Date passed to the pallet query in Initial. It is the construction time, unlike
        /// DeliveryDate, which is the next day.
        /// </summary>
        private DateTime m_dteSelectedDate = DateTime.Now;

        public DeliveryPageModel()
        {
            // LookupCommand only opens the popup by setting IsPopup. It does no lookup itself.
            LookupCommand = new Command(PopupShow);
            DeleteDeliveryCommand = new Command(RemoveDelivery);
        }

        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            // Both flags are cleared so scans are accepted again after the page returns, then all
            // lists are reloaded.
            m_blnPageHidden = false;
            m_blnScannerBusy = false;
            await Initial();
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // The busy flag is set here too, so scans stop at once. The hidden flag makes a scan
            // still in flight keep the scanner blocked when it finishes.
            m_blnPageHidden = true;
            m_blnScannerBusy = true;
        }

        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                // Set before the await, so a second barcode that arrives while the first is still
                // processing is ignored rather than queued.
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // Restores the busy flag from the page state: false while the page is visible,
                    // so the next scan is accepted, and true if the page disappeared during
                    // processing.
                    m_blnScannerBusy = m_blnPageHidden;
                }
            }
        }

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                // Barcodes of 11 characters or fewer are rejected without parsing. For example, a
                // 10-character code goes straight to "Invalid Barcode!".
                if (strBarcode.Length > 11)
                {
                    ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                    // A null parse result is reported as an invalid barcode, with a hint to
                    // download data.
                    if (objProductBarcodeEntity != null)
                    {
                        // ProcessBarcodeAsync is async void and reports its own exceptions through
                        // ManageExceptions. The handlers below deal with the length check and
                        // parse outcomes.
                        ProcessBarcodeAsync(objProductBarcodeEntity);
                    }
                    else
                    {
                        throw new AlertException("Invalid Barcode. Please download data if needed.");
                    }
                }
                else
                {
                    throw new AlertException("Invalid Barcode!");
                }
            }
            catch (ProductNotFoundException ex)
            {
                // An unknown product can be associated by a master operator, or by any user when
                // AllowAllUsersToAssociate is on. Everyone else gets an error that names the
                // barcode.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await Alert("Alert", ex.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");
                        // The raw barcode and its symbology are passed on so the association page
                        // can link them to a product.
                        var objBarcode = new FullBarcode
                        { 
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objBarcode);
                    }
                }
                else 
                {
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        private async void ProcessBarcodeAsync(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                // Destination is checked before vehicle, so when neither is selected the user sees
                // the destination message.
                if (SelectedDestination == null)
                {
                    throw new AlertException("No Destination has been selected!");
                }
                else if (SelectedVehicle == null)
                {
                    throw new AlertException("No Vehicle has been selected!");
                }
                else
                {
                    var lngPalletID = objProductBarcodeEntity.PalletNo;

                    // Only pallet barcodes are accepted. A product barcode that parsed correctly
                    // is still rejected here.
                    if (objProductBarcodeEntity.IsPallet)
                    {
                        AppendPallet(lngPalletID);
                    }
                    else
                    {
                        throw new AlertException("Invalid Barcode, barcode is not a Skip Bin!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        private void AppendPallet(long lngPalletID)
        {
            // A result above -1 is read as the ID of a delivery that already holds this pallet.
            // For example, 42 raises a message naming delivery 42, while -1 lets the insert go
            // ahead.
            var lngDelID = DBSQLDeliveryPallet.GetDeliveryByPalletID(MyDeclaration.SQLConnectionString, lngPalletID);

            if (lngDelID > -1)
            {
                throw new AlertException("Skip Bin ID (" + lngPalletID.ToString() + ") has already been scanned to Delivery ID (" + lngDelID.ToString() + ")!");
            }
            else
            {
                // Builds the row from the selected vehicle's plate, DeliveryDate and the selected
                // destination. ProcessBarcodeAsync confirms that both selections exist before
                // reaching here.
                var objDeliveryPallet = new DeliveryPallet()
                {
                    VehicleName = SelectedVehicle.CarPlate,
                    PalletID = lngPalletID,
                    DeliveryDate = DeliveryDate,
                    DeliveryDestinationID = SelectedDestination.DeliveryDestinationID,
                    DeliveryDestinationName = SelectedDestination.DeliveryDestinationName
                };

                // Insert returns the new delivery ID. A negative value means no row was created,
                // and the pallet is then not added to the list.
                objDeliveryPallet.DeliveryID = DBSQLDeliveryPallet.Insert(MyDeclaration.SQLConnectionString, objDeliveryPallet.VehicleName, objDeliveryPallet.PalletID, objDeliveryPallet.DeliveryDate, objDeliveryPallet.DeliveryDestinationID);

                if (objDeliveryPallet.DeliveryID >= 0)
                {
                    // The row is added on screen only after the database confirms the insert, so
                    // the list mirrors the table.
                    DeliveryPallets.Add(objDeliveryPallet);
                    this.EmitSuccess();
                }
                else
                {
                    throw new AlertException("Delivery was not created!");
                }
            }
        }

        private async void RemoveDelivery()
        {
            // The loading indicator is shown before the confirmation prompt and stays up until the
            // finally block.
            await ScreenLoading("Loading...");

            try
            {
                if (await Alert("Alert", "Are you sure you want to remove?", "Yes", "No"))
                {
                    // Bounds check on the bound index. For example, with 3 rows an ItemIndex of 3
                    // throws "Item Index (3) not found!".
                    if (ItemIndex > -1 && ItemIndex < DeliveryPallets.Count)
                    {
                        var objDeliveryPallet = DeliveryPallets[ItemIndex];
                        if (objDeliveryPallet != null)
                        {
                            // The row leaves the list only when Delete reports at least one
                            // affected row. Otherwise the list stays unchanged and no message is
                            // shown.
                            if (DBSQLDeliveryPallet.Delete(MyDeclaration.SQLConnectionString, objDeliveryPallet.DeliveryID) > 0)
                            {
                                DeliveryPallets.RemoveAt(ItemIndex);
                                // The index is reset to the first row after a removal. If the list
                                // is now empty, the next delete fails the bounds check.
                                ItemIndex = 0;
                            }
                        }
                    }
                    else
                    {
                        throw new AlertException("Item Index (" + ItemIndex.ToString() + ") not found!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        private async Task Initial()
        {
            await ScreenLoading("Loading...");

            try
            {
                // Destinations and pallets come from SQL Server and vehicles from the local
                // database. Pallets are limited to the "Skip Bin" type for SelectedDate.
                DestinationList = DBSQLDeliveryDestination.GetDeliveryDestinations(MyDeclaration.SQLConnectionString);
                VehicleList = await App.Database.GetVehicles();
                PalletList = DBSQLPallet.GetPallets(MyDeclaration.SQLConnectionString, SelectedDate, "Skip Bin");

                // GetDeliveryList is async void and is not awaited. It shows its own loading state
                // and handles its own errors.
                GetDeliveryList();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Adds the pallet chosen from PalletList through the same duplicate check and insert that
        /// a scanned barcode uses.
        /// </summary>
        public async void SelectPallet()
        {
            await ScreenLoading("Loading...");

            try
            {
                if(SelectedPallet == null)
                {
                    throw new AlertException("SKIP BIN has not been selected!");
                }
                else
                {
                    AppendPallet(SelectedPallet.PalletID);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// PopupShow and PopupClose only toggle IsPopup, which the view binds to show or hide the
        /// popup.
        /// </summary>
        public void PopupShow()
        {
            IsPopup = true;
        }

        public void PopupClose()
        {
            IsPopup = false;
        }

        public async void GetDeliveryList()
        {
            await ScreenLoading("Loading...");

            try
            {
                // Replaces the whole collection rather than clearing it, so the DeliveryPallets
                // setter raises a change and the view rebinds. Only rows for DeliveryDate are
                // loaded.
                DeliveryPallets = new ObservableRangeCollection<DeliveryPallet>(DBSQLDeliveryPallet.GetDeliveryPallets(MyDeclaration.SQLConnectionString, DeliveryDate));
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");

            base.Init(initData);

            try
            {
              
            }
            finally
            {
                ScreenFinished();
            }
        }

        #region Bindable Properties

        /// <summary>
        /// Bound to the selected row. RemoveDelivery reads it and resets it to 0 after a successful
        /// delete.
        /// </summary>
        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        public Picker SelectedPicker
        {
            get { return m_pckSelectedPicker; }
            set
            {
                m_pckSelectedPicker = value;
                RaisePropertyChanged("SelectedPicker");
            }
        }

        /// <summary>
        /// Changing this date only raises a notification. The list is reloaded only when
        /// GetDeliveryList runs.
        /// </summary>
        public DateTime DeliveryDate
        {
            get { return m_dtDeliveryDate; }
            set
            {
                m_dtDeliveryDate = value;
                RaisePropertyChanged("DeliveryDate");
            }
        }

        public List<Vehicle> VehicleList
        {
            get { return m_lstVehicleList; }
            set
            {
                m_lstVehicleList = value;
                RaisePropertyChanged("VehicleList");
            }
        }

        public Vehicle SelectedVehicle
        {
            get { return m_objSelectedVehicle; }
            set
            {
                m_objSelectedVehicle = value;
                RaisePropertyChanged("SelectedVehicle");
            }
        }

        public List<DeliveryDestination> DestinationList
        {
            get { return m_lstDestinationList; }
            set
            {
                m_lstDestinationList = value;
                RaisePropertyChanged("DestinationList");
            }
        }

        public DeliveryDestination SelectedDestination
        {
            get { return m_objSelectedDestination; }
            set
            {
                m_objSelectedDestination = value;
                RaisePropertyChanged("SelectedDestination");
            }
        }

        public ObservableRangeCollection<DeliveryPallet> DeliveryPallets
        {
            get { return m_lstDeliveryPallets; }
            set
            {
                m_lstDeliveryPallets = value;
                RaisePropertyChanged("DeliveryPallets");
            }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        /// <summary>
        /// Read only by Initial, so a new value affects PalletList the next time the view appears.
        /// </summary>
        public DateTime SelectedDate
        {
            get { return m_dteSelectedDate; }
            set
            {
                m_dteSelectedDate = value;
                RaisePropertyChanged("SelectedDate");
            }
        }

        public Pallet SelectedPallet
        {
            get { return m_objSelectedPallet; }
            set
            {
                m_objSelectedPallet = value;
                RaisePropertyChanged("SelectedPallet");
            }
        }

        /// <summary>
        /// Has no initial value and stays null until Initial assigns the query result.
        /// </summary>
        public List<Pallet> PalletList
        {
            get { return m_lstPalletList; }
            set
            {
                m_lstPalletList = value;
                RaisePropertyChanged("PalletList");
            }
        }

        #endregion

        #region Commands

        public Command LookupCommand { get; }

        public Command DeleteDeliveryCommand { get; }

        #endregion
    }
}
