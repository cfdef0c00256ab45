/*
 * Page model for a pallet location query screen. A scanned bay barcode is parsed and checked
 * against the local pallet locations. The pallets stored at that barcode are then loaded into a
 * bindable list. Two commands clear either every pallet in the scanned location or only the
 * selected one, each asking for confirmation first. The view filters the list by calling
 * FilterRecords for each pallet, using the filter text, column and condition held here. The view
 * is told to refilter through the FilterTextChanged delegate.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Pallets
{
    public class PalletLocationQueryPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Always replaced as a whole by GetPallets, and trimmed in place by the two clear
        /// commands; PalletCount is reset after each change so the header stays in step.
        /// </summary>
        private ObservableRangeCollection<Databases.Models.Pallet> m_lstPallets = new ObservableRangeCollection<Databases.Models.Pallet>();
        private string m_strPalletIDHeader = "Pallet ID (0)";
        /// <summary>
        /// Guards BarcodeScanned: while true, incoming scans are dropped. It is also held true
        /// while the page is not visible.
        /// </summary>
        private bool m_blnScannerBusy = false;
        private bool m_blnClearCommandCanExecute = true;
        private bool m_blnClearPalletCommandCanExecute = true;

        #region Filter Variables
        private string m_strFilterText = "";
        private string m_strSelectedColumn = "All Columns";
        private string m_strSelectedCondition = "Equals";
        #endregion

        private Databases.Models.Pallet m_pSelectedPallet = null;
        private BayCodeParser m_bcpBayCode = null;
        private Databases.Models.PalletLocation m_plBarcodeLocation = null;
        private int m_intPalletCount = 0;

        /// <summary>
        /// Raised from the FilterText setter so the view can reapply FilterRecords; it is invoked
        /// without a null check, so it must be assigned before FilterText is first set.
        /// </summary>
        internal delegate void FilterChanged();
        internal FilterChanged FilterTextChanged;

        /// <summary>
        /// Each command's CanExecute reads its own flag, which the command body clears while it
        /// runs, so a second tap is refused until the first finishes.
        /// </summary>
        public PalletLocationQueryPageModel()
        {
            ClearCommand = new Command(Clear, () => m_blnClearCommandCanExecute);
            ClearPalletCommand = new Command(ClearPallet, () => m_blnClearPalletCommandCanExecute);
        }

        /// <summary>
        /// A scan that arrives while a previous one is still being processed is ignored rather than
        /// queued; the finally block frees the flag even when processing throws.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Shows a loading indicator, then validates the barcode in three stages before any pallets
        /// are fetched. Any failure, including an AlertException raised here, is passed to
        /// ManageExceptions and clears BayCode; the indicator is always dismissed.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode)
        {
            try
            {
                await ScreenLoading("Loading...");
                this.BayCode = new BayCodeParser(strBarcode);

                if (!this.BayCode.IsValid)
                    throw new AlertException("Barcode is invalid!");
                if (!this.BayCode.HasLocationID)
                    throw new AlertException("Barcode does not have a location!");
                // The location is looked up in the local database by the parsed location ID, so a
                // location missing locally fails here even if the barcode itself is well formed.
                this.BarcodeLocation = App.Database.GetPalletLocation(this.BayCode.LocationID);
                if (this.BarcodeLocation == null)
                    throw new AlertException($"Barcode location ID ({this.BayCode.LocationID}) not found, please download data!");
                // Pallets are fetched by the raw barcode string, not by the parsed location ID.
                await GetPallets(strBarcode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
                // BarcodeLocation and Pallets are left as they were, apart from BarcodeLocation
                // becoming null when the local lookup found nothing.
                this.BayCode = null;
            }
            finally
            {
                ScreenFinished();
            }
        }

        #region Data Getters & Setters

        public ObservableRangeCollection<Databases.Models.Pallet> Pallets
        {
            get
            {
                return m_lstPallets;
            }
            set
            {
                m_lstPallets = value;
                RaisePropertyChanged("Pallets");
            }
        }
        public Databases.Models.Pallet SelectedPallet
        {
            get
            {
                return m_pSelectedPallet;
            }
            set
            {
                m_pSelectedPallet = value;
                RaisePropertyChanged("SelectedPallet");
            }
        }
        public BayCodeParser BayCode
        {
            get
            {
                return m_bcpBayCode;
            }
            set
            {
                m_bcpBayCode = value;
                RaisePropertyChanged("BayCode");
            }
        }
        public Databases.Models.PalletLocation BarcodeLocation
        {
            get
            {
                return m_plBarcodeLocation;
            }
            set
            {
                m_plBarcodeLocation = value;
                RaisePropertyChanged("BarcodeLocation");
            }
        }
        public int PalletCount
        {
            get
            {
                return m_intPalletCount;
            }
            set
            {
                m_intPalletCount = value;
                // The header is derived from the count, e.g. a count of 3 gives "Pallet ID (3)".
                PalletIDHeader = "Pallet ID (" + m_intPalletCount + ")";
                RaisePropertyChanged("PalletCount");
            }
        }

        public string PalletIDHeader
        {
            get
            {
                return m_strPalletIDHeader;
            }
            set
            {
                m_strPalletIDHeader = value;
                RaisePropertyChanged("PalletIDHeader");
            }
        }

        #endregion

        #region Commands

        public Command ClearCommand { get; }
        /// <summary>
        /// Clears every pallet in the scanned location after a yes/no prompt; a missing scan is
        /// reported through ManageExceptions instead of prompting.
        /// </summary>
        private async void Clear()
        {
            m_blnClearCommandCanExecute = false;
            ClearCommand.ChangeCanExecute();

            try
            {
                if (this.BarcodeLocation == null)
                    throw new AlertException("Location not scanned!");

                if (await YesNoMessage("Clear Location", "Are you sure you wish to clear all pallets in this location (" + this.BarcodeLocation.PalletLocationDescription + ")?"))
                {
                    // The clear runs against the SQL connection from AppSettings by location ID
                    // and returns the number of pallets cleared, which is shown in the following
                    // alert.
                    int intResults = await Databases.Models.Pallet.ClearPalletsInLocation(AppSettings.Instance.SQLConnectionString, this.BarcodeLocation.PalletLocationID);

                    await Alert("Location Cleared", $"Pallets Cleared ({intResults}) from location ({this.BarcodeLocation.PalletLocationDescription})");

                    // The local list is emptied only after the database call succeeds; if it
                    // throws, the catch leaves the list unchanged.
                    this.Pallets.Clear();
                    this.SelectedPallet = null;
                    this.PalletCount = this.Pallets.Count;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                m_blnClearCommandCanExecute = true;
                ClearCommand.ChangeCanExecute();
            }
        }
        public Command ClearPalletCommand { get; }
        /// <summary>
        /// Removes only the selected pallet from the scanned location; both a scanned location and
        /// a selection are required before the prompt appears.
        /// </summary>
        private async void ClearPallet()
        {
            m_blnClearPalletCommandCanExecute = false;
            ClearPalletCommand.ChangeCanExecute();

            try
            {
                if (this.BarcodeLocation == null)
                    throw new AlertException("Location not scanned!");
                if (this.SelectedPallet == null)
                    throw new AlertException("Pallet not selected!");

                if (await YesNoMessage("Clear Location", $"Are you sure you wish to remove Pallet ID ({this.SelectedPallet.PalletID}) from this location ({this.BarcodeLocation.PalletLocationDescription})?"))
                {
                    // The database change happens first, so a failure here leaves the pallet in
                    // the list and still selected.
                    await this.SelectedPallet.ClearPalletInLocation(AppSettings.Instance.SQLConnectionString, this.BarcodeLocation.PalletLocationID);

                    await Alert("Pallet Removed", $"Pallet ID ({this.SelectedPallet.PalletID}) removed from this location ({this.BarcodeLocation.PalletLocationDescription})");

                    // Remove needs the selected reference, so it must run before SelectedPallet is
                    // set to null.
                    this.Pallets.Remove(this.SelectedPallet);
                    this.SelectedPallet = null;
                    this.PalletCount = this.Pallets.Count;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                m_blnClearPalletCommandCanExecute = true;
                ClearPalletCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// Called by ProcessBarcode after validation; it assumes the barcode has already been
        /// checked.
        /// </summary>
        public async Task GetPallets(string strBarcode)
        {
            List<Databases.Models.Pallet> lstPallets = await Databases.Models.Pallet.GetPalletsByBayCode(AppSettings.Instance.SQLConnectionString, strBarcode);

            // A new collection is assigned rather than refilled, so bindings receive a change
            // notification for Pallets itself.
            this.Pallets = new ObservableRangeCollection<Databases.Models.Pallet>(lstPallets);
            this.PalletCount = this.Pallets.Count;
        }

        #region Filter Commands

        public string FilterText
        {
            get
            {
                return m_strFilterText;
            }
            set
            {
                m_strFilterText = value;
                // The view is asked to refilter before the FilterText change notification is
                // raised.
                OnFilterTextChanged();
                RaisePropertyChanged("FilterText");
            }
        }

        /// <summary>
        /// Neither this setter nor SelectedColumn raises a notification or calls FilterTextChanged,
        /// so a new choice only affects results once the filter is next reapplied.
        /// </summary>
        public string SelectedCondition
        {
            get
            {
                return m_strSelectedCondition;
            }
            set
            {
                m_strSelectedCondition = value;
            }
        }

        public string SelectedColumn
        {
            get
            {
                return m_strSelectedColumn;
            }
            set
            {
                m_strSelectedColumn = value;
            }
        }

        private void OnFilterTextChanged()
        {
            FilterTextChanged();
        }

        /// <summary>
        /// Compares one named property of the pallet as lowercase text. "Contains" matches a
        /// substring, "Equals" needs identical text, "NotEquals" needs different text, and any
        /// other condition returns false. For example, a description "Red Box" with filter "red
        /// box" and Equals gives true.
        /// </summary>
        private bool MakeStringFilter(Databases.Models.Pallet o, string option, string condition)
        {
            // The option must name a public property of the pallet with a non-null value,
            // otherwise this line throws.
            object obj = o.GetType().GetProperty(option).GetValue(o, null);
            obj = obj.ToString().ToLower(); //for case insensitive we are converting everything to lowercase
            string filterText = FilterText.ToLower();

            MethodInfo[] methodInfo = typeof(String).GetMethods();
            int methodCount = methodInfo.Count();
            if (methodCount == 0)
            {
                return false;
            }
            else
            {
                // Contains is called through reflection on the lowercased value string, taking the
                // first String method with that name.
                if (condition == "Contains")
                {
                    return (bool)methodInfo.FirstOrDefault(method => method.Name == condition).Invoke(obj, new Object[] { filterText });
                }
                else
                {
                    // The Equals and NotEquals results come from this one comparison of the two
                    // lowercased strings.
                    if (obj.ToString() == filterText.ToString())
                    {
                        bool result = string.Equals(obj.ToString(), filterText.ToString());
                        if (condition == "Equals")
                        {
                            return result;
                        }
                        else if (condition == "NotEquals")
                            return false;
                    }
                    else
                    {
                        if (condition == "NotEquals")
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Used only when the filter text parses as a number and a specific column is chosen. A
        /// value that is not numeric, or any condition other than Equals or NotEquals, gives false.
        /// </summary>
        private bool MakeNumericFilter(Databases.Models.Pallet o, string option, string condition)
        {
            object value = o.GetType().GetProperty(option).GetValue(o, null);
            if (double.TryParse(value.ToString(), out double x )) { 
                switch (condition)
                {
                    case "Equals":
                        try
                        {
                            // Both the text and the number must match, so a value "5" does not
                            // equal filter text "5.0" even though both parse to 5.
                            if ((value.ToString() == FilterText) && (Convert.ToDouble(value) == Convert.ToDouble(FilterText)))
                            {
                                return true;
                            }
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine(e);
                        }
                        break;
                    case "NotEquals":
                        try
                        {
                            // If either side cannot be converted, the catch treats the pair as not
                            // equal and returns true.
                            if (Convert.ToDouble(FilterText) != Convert.ToDouble(value))
                            {
                                return true;
                            }
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine(e);
                            return true;
                        }
                        break;
                    default:
                        break;
                }
            }
            return false;
        }

        /// <summary>
        /// Filter predicate for one list item. Anything that is not a Pallet is rejected, and empty
        /// filter text accepts every pallet. Numeric text with a named column uses the numeric
        /// comparison, and all other cases use text matching.
        /// </summary>
        public bool FilterRecords(object o)
        {
            double temp;
            bool isNumeric = double.TryParse(FilterText, out temp);
            if(o is Databases.Models.Pallet pallet)
            {
                if(FilterText.Equals(""))
                {
                    return true;
                }
                else if(isNumeric && !SelectedColumn.Equals("All Columns"))
                {
                        // With "All Columns" chosen, numeric text skips this branch and is matched
                        // as text below.
                        return MakeNumericFilter(pallet, SelectedColumn, SelectedCondition);
                } 
                else
                {
                    if (SelectedColumn.Equals("All Columns"))
                    {
                        // "All Columns" means PalletID and PalletProductDescription only, matched
                        // as a case-insensitive substring whatever the selected condition.
                        if (
                            pallet.PalletID.ToString().ToLower().Contains(FilterText.ToLower()) ||
                            pallet.PalletProductDescription.ToLower().Contains(FilterText.ToLower())
                            )
                        {
                            return true;
                        }
                        return false;
                    } else
                    {                        
                        return MakeStringFilter(pallet, SelectedColumn, SelectedCondition);
                    }
                }
            }
            return false;
        }

        #endregion

        #endregion

        /// <summary>
        /// Scanning resumes when the page shows again, even if a scan was still in progress when it
        /// was hidden.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Marking the scanner busy makes BarcodeScanned drop every scan while the page is hidden.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }
    }
}
