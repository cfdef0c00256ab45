/*
 * Backs a screen for viewing and editing one MSA lot: on Init it loads the hung-method and breed
 * selection lists from config (inserting defaults when missing), then loads the lot by LotID into
 * bindable properties. The page supplies MainGrid. SetFirstControl and GetNextControl then step
 * focus through its children by TabIndex, recolouring each field as selected, valid or in error.
 * The colouring depends on the shared TabIndex, CurrentControl and the Errors dictionary.
 * UpdateCommand runs VerifyLot, which checks Breed and Hung against the lists, and only on success
 * writes the lot back through DBSQLLot. SetConfigAsync must finish before verification or field
 * descriptions run, since both read Configs and the lists.
 */
using System;
using System.Linq;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Custom_Classes;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Most state changes go through the bindable properties, so each assignment also raises
    /// PropertyChanged for the view.
    /// </summary>
    public class MSALotPageModel : BasePageModel
    {

        #region Private Variables (To enhance code maintainability, please try to use ONLY 30 Private Variables per ViewModel!)

        /// <summary>
        /// Inclusive range that IncrementIndex treats as a valid TabIndex; it matches the six cases
        /// handled in SetFieldDescription.
        /// </summary>
        private int intMinTabIndex = 1;
        private int intMaxTabIndex = 6;
        private global::Xamarin.Forms.Grid m_objMainGrid;
        /// <summary>
        /// Shared position in the tab order. SetFieldSelected and GetNextControl overwrite it, and
        /// it picks both the Errors entry and the description that apply to CurrentControl.
        /// </summary>
        private int m_intTabIndex = 1;
        private object m_objControl;
        private long m_lngLotID;
        private int m_intLotNumber;
        private DateTime m_dteLotDate;
        /// <summary>
        /// Label shown before a lot is loaded; DisplayMSALotData replaces it with the same prefix
        /// plus the lot date.
        /// </summary>
        private string m_strLotDateString = "Lot Number Date ";
        private List<string> m_listBreedList;
        private string m_strBreed;
        private List<string> m_listHungList;
        private string m_strHung;
        private bool m_blHGP;
        private bool m_blRinse;
        private bool m_blMilkFedVealer;
        private bool m_blSaleyard;
        /// <summary>
        /// Doubles as the status line: it shows field descriptions, verification errors, exception
        /// text and update results, and each writer overwrites or appends to it.
        /// </summary>
        private string m_strMessageError = "";
        private bool m_blVerifyData = true;
        /// <summary>
        /// Filled once by SetConfigAsync with the raw comma-separated selection strings, keyed by
        /// config key.
        /// </summary>
        private Dictionary<string, string> m_dicConfigs = new Dictionary<string, string>();
        /// <summary>
        /// Per-field error text keyed by TabIndex. VerifyLot also uses key 0 for empty fields and
        /// key 8 for list mismatches. A blank value counts the same as no entry when fields are
        /// recoloured.
        /// </summary>
        private Dictionary<int, string> m_dicErrors = new Dictionary<int, string>();

        #endregion Private Variables

        #region Public Variables

        /// <summary>
        /// Must be assigned by the page before SetFirstControl or GetNextControl is called; both
        /// throw AlertException while it is null.
        /// </summary>
        public global::Xamarin.Forms.Grid MainGrid
        {
            get { return m_objMainGrid; }
            set { m_objMainGrid = value; RaisePropertyChanged(nameof(MainGrid)); }
        }
        public int TabIndex
        {
            get { return m_intTabIndex; }
            set { m_intTabIndex = value; RaisePropertyChanged(nameof(TabIndex)); }
        }
        public object CurrentControl
        {
            get { return m_objControl; }
            set { m_objControl = value; RaisePropertyChanged(nameof(CurrentControl)); }
        }
        public long LotID
        {
            get { return m_lngLotID; }
            set { m_lngLotID = value; RaisePropertyChanged(nameof(LotID)); }
        }
        public int LotNumber
        {
            get { return m_intLotNumber; }
            set { m_intLotNumber = value; RaisePropertyChanged(nameof(LotNumber)); }
        }
        public DateTime LotDate
        {
            get { return m_dteLotDate; }
            set { m_dteLotDate = value; RaisePropertyChanged(nameof(LotDate)); }
        }
        public string LotDateString
        {
            get { return m_strLotDateString; }
            set { m_strLotDateString = value; RaisePropertyChanged(nameof(LotDateString)); }
        }
        public List<string> BreedList
        {
            get { return m_listBreedList; }
            set { m_listBreedList = value; RaisePropertyChanged(nameof(BreedList)); }
        }
        public string Breed
        {
            get { return m_strBreed; }
            set { m_strBreed = value; RaisePropertyChanged(nameof(Breed)); }
        }
        public List<string> HungList
        {
            get { return m_listHungList; }
            set { m_listHungList = value; RaisePropertyChanged(nameof(HungList)); }
        }
        public string Hung
        {
            get { return m_strHung; }
            set { m_strHung = value; RaisePropertyChanged(nameof(Hung)); }
        }
        public bool HGP
        {
            get { return m_blHGP; }
            set { m_blHGP = value; RaisePropertyChanged(nameof(HGP)); }
        }
        public bool Rinse
        {
            get { return m_blRinse; }
            set { m_blRinse = value; RaisePropertyChanged(nameof(Rinse)); }
        }
        public bool MilkFedVealer
        {
            get { return m_blMilkFedVealer; }
            set { m_blMilkFedVealer = value; RaisePropertyChanged(nameof(MilkFedVealer)); }
        }
        public bool Saleyard
        {
            get { return m_blSaleyard; }
            set { m_blSaleyard = value; RaisePropertyChanged(nameof(Saleyard)); }
        }
        public string MessageError
        {
            get { return m_strMessageError; }
            set { m_strMessageError = value; RaisePropertyChanged(nameof(MessageError)); }
        }
        public bool VerifyData
        {
            get { return m_blVerifyData; }
            set { m_blVerifyData = value; RaisePropertyChanged(nameof(VerifyData)); }
        }
        public Dictionary<string, string> Configs
        {
            get { return m_dicConfigs; }
            set { m_dicConfigs = value; RaisePropertyChanged(nameof(Configs)); }
        }
        public Dictionary<int, string> Errors
        {
            get { return m_dicErrors; }
            set { m_dicErrors = value; RaisePropertyChanged(nameof(Errors)); }
        }

        #endregion Public Variables

        #region Public Methods

        /// <summary>
        /// Starts navigation at TabIndex 1. The control found is stored in CurrentControl before
        /// SetCurrentControl runs, so that call first repaints it as valid or error and then
        /// immediately as selected. Errors are shown as an alert because this is an async void
        /// method.
        /// </summary>
        public async void SetFirstControl()
        {
            try
            {
                if (MainGrid == null)
                    throw new AlertException("Main Form is null!");

                TabIndex = 1;
                // FirstOrDefault returns null when no child has TabIndex 1, and then nothing is
                // highlighted or focused.
                CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == TabIndex);

                if (CurrentControl != null)
                {
                    SetCurrentControl(CurrentControl);
                    Focus(CurrentControl);
                }
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "Ok");
            }
        }
        /// <summary>
        /// Moves to the child whose TabIndex follows the current one. Example: from 3,
        /// IncrementIndex gives 4; the field at 3 is recoloured by its Errors[3] entry, and the
        /// child with TabIndex 4 becomes selected and focused.
        /// </summary>
        public async void GetNextControl()
        {
            try
            {
                if (MainGrid == null)
                    throw new AlertException("Main Form is null!");

                int intPrevIndex = TabIndex;
                // IncrementIndex changes TabIndex in place, so the old value is saved first and
                // restored below.
                IncrementIndex();
                var objNext = MainGrid.Children.FirstOrDefault(t => t.TabIndex == TabIndex);
                int intNextIndex = TabIndex;
                // The previous field is recoloured using its own TabIndex, then the next field
                // (which may be null) becomes current at the new TabIndex.
                TabIndex = intPrevIndex;
                // When objNext is null or not a picker, checkbox or entry, SetFieldSelected
                // changes nothing. The description shown is then for the previous index, and
                // CurrentControl becomes null just after.
                SetCurrentControl(objNext);
                CurrentControl = objNext;
                TabIndex = intNextIndex;

                if (CurrentControl != null)
                {
                    Focus(CurrentControl);
                }
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "Ok");
            }
        }
        /// <summary>
        /// Repaints the outgoing CurrentControl from Errors[TabIndex], then selects objSender.
        /// SetFieldSelected moves TabIndex to objSender's index before SetFieldDescription runs.
        /// That ordering is why the old field is judged by the old index and the text describes the
        /// new one.
        /// </summary>
        public void SetCurrentControl(object objSender)
        {
            // On the first call, when no control is current, there is nothing to repaint and only
            // the new field is selected.
            if (CurrentControl != null)
            {
                //Reset all other fields to Valid or Error.
                if (Errors.ContainsKey(TabIndex))  //Set Error Background and FontSize.
                {
                    if (!string.IsNullOrWhiteSpace(Errors[TabIndex]))
                    {
                        //has error
                        SetFieldError(CurrentControl);

                    }
                    else
                    {
                        SetFieldValid(CurrentControl);
                    }
                }
                else
                {
                    SetFieldValid(CurrentControl);
                }
            }

            //Set new field to Active
            SetFieldSelected(objSender);

            //Display information about Active field in the messageerror field.
            SetFieldDescription();
        }
        /// <summary>
        /// Colours a field red and appends its error after the field description. Only a non-blank
        /// Errors entry at the current TabIndex does this; otherwise the field keeps its colours
        /// and MessageError is untouched. Focus moves to objSender in every case.
        /// </summary>
        public void SetCurrentControlError(object objSender)
        {
            if (Errors.ContainsKey(TabIndex))
            {
                if (!string.IsNullOrWhiteSpace(Errors[TabIndex]))
                {
                    SetFieldError(objSender); //Set field to red.
                    SetFieldDescription();  //Display field information
                    MessageError = MessageError + " " + Errors[TabIndex];
                }
            }

            Focus(objSender);
        }
        /// <summary>
        /// The entry is blanked rather than removed, so the key remains and SetCurrentControl
        /// afterwards treats the field as valid.
        /// </summary>
        public void SetCurrentControlValid(object objSender)
        {
            SetFieldValid(objSender); //Set field to White.

            //Reset error on field Error.
            if (Errors.ContainsKey(TabIndex))
            {
                Errors[TabIndex] = "";
            }
        }
        /// <summary>
        /// Uses the same colours as SetFieldSelected but leaves CurrentControl and TabIndex
        /// unchanged, so it only restyles the control. Types other than the three handled are
        /// ignored.
        /// </summary>
        public void SetCurrentControlActive(object objSender)
        {
            if (objSender is CustomPicker picker)
            {
                picker.BackgroundColor = Color.LightBlue;
                picker.TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox cb)
            {
                cb.BackgroundColor = Color.LightBlue;
                cb.TextColor = Color.Black;
            }
            else if (objSender is CustomEntry en)
            {
                en.BackgroundColor = Color.LightBlue;
                en.TextColor = Color.Black;
            }


        }

        #endregion Public Methods

        #region Custom Methods

        /// <summary>
        /// Clears only VerifyData and MessageError; values already stored in Errors are kept.
        /// </summary>
        public void ResetError()
        {
            VerifyData = true;
            MessageError = "";
        }
        /// <summary>
        /// Runs every check without stopping at the first failure, so several messages can be
        /// collected. On failure MessageError is the prefix followed by every value in Errors,
        /// blank ones included. Example with the default lists: Breed "25", Hung "XX" gives "Data
        /// Entry Error: Hung Method Is Not One of AT,TC,TL,TX. ".
        /// </summary>
        public bool VerifyLot()
        {
            //Reset Errors and Warnings
            ResetError();


            //has error
            if (string.IsNullOrWhiteSpace(Breed) || string.IsNullOrWhiteSpace(Hung))
            {
                // Key 0 is outside the 1–6 field range, so this message is never tied to a single
                // control's colouring.
                Errors[00] = "Some Fields Are Empty. "; //Hardcoded because all fields independent.
                VerifyData = false;
            }

            // Requires BreedList to be loaded by SetConfigAsync; before that, calling Contains on
            // the null list throws.
            if (!VerifyBreed())
            {
                VerifyData = false;
            }

            if (!VerifyHung())
            {
                VerifyData = false;
            }


            //Has error, display error message
            if (!VerifyData)
            {
                MessageError = "Data Entry Error: ";
                foreach (var p in Errors)
                {
                    MessageError += p.Value;
                }
            }

            return VerifyData;

        }
        #region Verification

        /// <summary>
        /// The match is exact and case-sensitive against the split list, so "25" passes with the
        /// default list but " 25" or "25.0" do not. The message quotes the raw config string.
        /// </summary>
        public bool VerifyBreed()
        {
            //has error
            if (!(BreedList.Contains(Breed)))
            {
                Errors[08] = "Breed Percentage Is Not One of " + Configs["MsaBreedSelectionList"] + ". ";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Same rule as VerifyBreed but for Hung against HungList. It writes its message under the
        /// same key, 8.
        /// </summary>
        public bool VerifyHung()
        {
            //has error
            if (!(HungList.Contains(Hung)))
            {
                Errors[08] = "Hung Method Is Not One of " + Configs["MsaHungSelectionList"] + ". ";
                return false;
            }
            return true;
        }


        #endregion Verification
        #region Configs

        //Async Retrieves Configs form Database, will use default values OR throw error to alert the user.
        private async Task SetConfigAsync()
        {
            // Each of the two keys follows the same steps: read, insert a default if absent,
            // reject a blank value, store it in Configs, then build the list.
            var config = new Config();


            config = App.Database.GetConfig("MsaHungSelectionList");
            if (config == null)
            {
                // The default values inserted here are what the lists hold when no config row
                // exists yet.
                config = await InsertConfigAsync("MsaHungSelectionList", "AT,TC,TL,TX", "MsaHungSelectionList: A list of allowed selections for the MSA Lot Hung Method Field.");
            }
            if (string.IsNullOrWhiteSpace(config.ConfigValue))
            {
                throw new AlertException("The Config Value (" + config.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            // Dictionary.Add throws on a duplicate key, so this method can only succeed once per
            // instance. The value has to be stored before GetSelectionList, which reads it back
            // from Configs.
            Configs.Add(config.ConfigKey, config.ConfigValue);
            //Create Hung List
            HungList = GetSelectionList("MsaHungSelectionList");


            config = App.Database.GetConfig("MsaBreedSelectionList");
            if (config == null)
            {
                config = await InsertConfigAsync("MsaBreedSelectionList", "0,12,18,25,38,50,75,100,X", "MsaBreedSelectionList: A list of allowed selections for the MSA Breed Field.");
            }
            if (string.IsNullOrWhiteSpace(config.ConfigValue))
            {
                throw new AlertException("The Config Value (" + config.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(config.ConfigKey, config.ConfigValue);
            //Create Breed List
            BreedList = GetSelectionList("MsaBreedSelectionList");



        }
        //Async insert config value in database.
        private async Task<Config> InsertConfigAsync(string strKey, string strVal, string strDesc)
        {
            // The config built here is returned as-is rather than read back, and it becomes the
            // value used for this session.
            var config = new Config { ConfigKey = strKey, ConfigValue = strVal, ConfigDescription = strDesc };
            // A row count below 1 is treated as a failed insert and raised as an alert.
            if ((await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, config)) < 1) { throw new AlertException("Unable to insert Config Value"); }
            return config;
        }
        //Splits config value string to string array based off ','.
        private List<string> GetSelectionList(string strKey)
        {
            if (!Configs.ContainsKey(strKey))
            {
                throw new AlertException("Config " + strKey + " does not exist, Please input a selection list value in the config table!");
            }

            return Configs[strKey].Split(',').ToList();
        }

        #endregion Configs

        #region Process Field

        /// <summary>
        /// Steps forward only from inside 1..6, so the index can reach 7. Anything outside that
        /// range goes to 0 and stays there. Traced: 3→4, 6→7, 7→0, 0→0. No child is normally
        /// expected at 0 or 7, so GetNextControl then finds nothing.
        /// </summary>
        private void IncrementIndex()
        {
            if (TabIndex >= intMinTabIndex && TabIndex <= intMaxTabIndex)
            {
                TabIndex += 1;
            }
            else
            {
                //Overflow Index value.
                TabIndex = 0;
            }

        }
        /// <summary>
        /// Only pickers, Syncfusion checkboxes and custom entries can take focus here; any other
        /// object, including null, is ignored.
        /// </summary>
        private void Focus(object objSender)
        {
            if (objSender is CustomPicker picker)
                picker.Focus();
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox cb)
                cb.Focus();
            else if (objSender is CustomEntry en)
                en.Focus();
        }
        /// <summary>
        /// Copies the stored lot into the bound properties. The Breed text must equal a BreedList
        /// entry exactly for a later VerifyBreed to pass. It throws AlertException when the id is
        /// not found, which Init and ReadCommand each catch.
        /// </summary>
        private void DisplayMSALotData()
        {
            var msalot = DBSQLLot.GetLot(MyDeclaration.SQLConnectionString, LotID);
            if (msalot == null)
            {
                throw new AlertException("Lot ID (" + LotID.ToString() + ") cannot be found!");
            }

            //Use to display the Screen Data on the Page.
            LotDate = msalot.LotDate;
            LotNumber = msalot.LotNumber;
            Breed = msalot.BreedPercentage.ToString();
            HGP = msalot.HGP;
            Rinse = msalot.Rinse;
            MilkFedVealer = msalot.MilkFedVealer;
            Hung = msalot.HungMethod;
            Saleyard = msalot.Saleyard;

            //UI Update Time
            Task.Delay(30);
            // Both strings use the device's short date format. The MessageError summary replaces
            // whatever status text was showing.
            LotDateString = "Lot Number Date " + LotDate.ToShortDateString();
            MessageError = "Date: " + LotDate.ToShortDateString() + " Lot No: " + LotNumber.ToString();
        }
        /// <summary>
        /// LotID -1 is the value Init treats as no lot, so the negative check stops that case from
        /// being written. Breed goes to the database as the selected string.
        /// </summary>
        private void UpdateLot()
        {
            if (LotID < 0)
            {
                throw new AlertException("Lot ID has not been set!");
            }

            // The row count returned decides success; fewer than one committed row is reported as
            // a failure.
            int intRowCommitted = DBSQLLot.UpdateLot(MyDeclaration.SQLConnectionString, LotID, Breed, Hung, HGP, MilkFedVealer, Rinse, Saleyard);
            if (intRowCommitted < 1)
            {
                throw new AlertException("Lot Data Did Not Updated Successfully!");
            }

            MessageError = "Lot Data updated Successfully.";
        }

        #endregion Process Field
        #region Managing Fields' Color

        /// <summary>
        /// White text on red marks a field with an error; SetCurrentControl and
        /// SetCurrentControlError choose when it applies.
        /// </summary>
        private void SetFieldError(object objSender)
        {
            if (objSender is CustomPicker picker)
            {
                picker.BackgroundColor = Color.Red;
                picker.TextColor = Color.White;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox cb)
            {
                cb.BackgroundColor = Color.Red;
                cb.TextColor = Color.White;
            }
            else if (objSender is CustomEntry en)
            {
                en.BackgroundColor = Color.Red;
                en.TextColor = Color.White;
            }

        }
        /// <summary>
        /// Besides colouring, this is where CurrentControl and TabIndex follow the newly selected
        /// control. It reads the control's own TabIndex, so the grid's TabIndex values define the
        /// navigation order.
        /// </summary>
        private void SetFieldSelected(object objSender)
        {
            if (objSender is CustomPicker picker)
            {
                CurrentControl = objSender;
                TabIndex = picker.TabIndex;
                picker.BackgroundColor = Color.LightBlue;
                picker.TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox cb)
            {
                CurrentControl = objSender;
                TabIndex = cb.TabIndex;
                cb.BackgroundColor = Color.LightBlue;
                cb.TextColor = Color.Black;
            }
            else if (objSender is CustomEntry en)
            {
                CurrentControl = objSender;
                TabIndex = en.TabIndex;
                en.BackgroundColor = Color.LightBlue;
                en.TextColor = Color.Black;
            }
        }
        /// <summary>
        /// Resets a field to the neutral white look used when its Errors entry is missing or blank.
        /// </summary>
        private void SetFieldValid(object objSender)
        {
            if (objSender is CustomPicker picker)
            {
                picker.BackgroundColor = Color.White;
                picker.TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox cb)
            {
                cb.BackgroundColor = Color.White;
                cb.TextColor = Color.Black;
            }
            else if (objSender is CustomEntry en)
            {
                en.BackgroundColor = Color.White;
                en.TextColor = Color.Black;
            }


        }
        /// <summary>
        /// Reads Configs for indices 1 and 5, so it throws KeyNotFoundException if SetConfigAsync
        /// has not stored both keys. For any index outside 1..6 MessageError is left as it was.
        /// </summary>
        private void SetFieldDescription()
        {
            switch (TabIndex)
            {
                #region Field Info
                case 1:
                    MessageError = "Breed Percentage (Epbi), List Options: " + Configs["MsaBreedSelectionList"] + ".";
                    break;
                case 2:
                    MessageError = "HGP Status (Hgp), Y/N.";
                    break;
                case 3:
                    MessageError = "Rince (Rince Flush), Y/N.";
                    break;
                case 4:
                    MessageError = "MFV (Milk Fed Vealer), Y/N.";
                    break;
                case 5:
                    MessageError = "Hung Method (Hang Method), List Options: " + Configs["MsaHungSelectionList"] + ".";
                    break;
                case 6:
                    MessageError = "Saleyard, Y/N.";
                    break;
                #endregion Field Info
                default:
                    //Do Nothing
                    break;
            }


        }
        #endregion Managing Fields' Color

        #endregion Custom Methods

        #region Commands (To enhance code maintainability, please try to use ONLY 20 Commands per ViewModel!)

        /// <summary>
        /// A new Command is built on every get. Errors during loading go to MessageError instead of
        /// an alert, and ScreenFinished runs whether or not the load succeeds.
        /// </summary>
        public Command ReadCommand
        {
            get { return new Command(async () => {
                    await ScreenLoading("Loading...");
                    try
                    {
                        DisplayMSALotData();
                    }
                    catch (Exception ex)
                    {
                        MessageError = ex.Message;
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                }); }
        }
        public Command UpdateCommand
        {
            get { return new Command(async () => { 
                    await ScreenLoading("Loading..."); 
                    try 
                    { 
                        // UpdateLot runs only after verification passes; otherwise MessageError
                        // keeps the verification text.
                        if (VerifyLot()) { UpdateLot(); }
                    } 
                    catch (Exception ex)
                    { 
                        MessageError = ex.Message; 
                    }
                    finally 
                    { 
                        ScreenFinished(); 
                    }
                }); 
            }
        }
        public Command CloseCommand
        {
            // Returns to the root page without saving; edits not sent through UpdateCommand are
            // dropped.
            get { return new Command(async () => {
                    try
                    {
                        await CoreMethods.PopToRoot(true);
                    }
                    catch (Exception ex)
                    {
                        MessageError = ex.Message;
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                }); }
        }

        #endregion Commands

        #region Screen Methods
        //Runs once immediately before opening screen (ALWAYS declared FIRST in ViewModels)
        public override async void Init(object initData)
        {
            // The loading screen is shown before base.Init, and the finally block clears it even
            // when config or lot loading fails.
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
                // Runs first because field descriptions, verification and the selection lists all
                // depend on Configs.
                await SetConfigAsync();

                //Lot data cannot be loaded without this.
                if (initData is long)
                {
                    // Only a boxed long is accepted. For any other initData LotID keeps its value
                    // (0 on a new instance), which is not -1, so the lookup below still runs with
                    // that id.
                    LotID = Converters.ConvertToLong(initData.ToString());
                }

                //Only allowed edit Lot if it is for grading purpose.
                if (LotID != -1)
                {
                    DisplayMSALotData();
                }
            }
            catch (Exception ex)
            {
                // Exceptions here go through ManageExceptions with a generic title; an invalid
                // config or a missing lot both arrive this way.
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion Screen Methods
    }


}
