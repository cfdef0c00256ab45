/*
 * Backs a carcass grading screen. An operator scans or types a kill number, and the matching kill
 * record is loaded into bindable fields. Each field is then checked against ranges and selection
 * lists read from a config table, and the record is written back before a grade is requested from
 * a web service. Init must run SetConfigAsync first, because every range check, field description
 * and selection list reads the Configs dictionary it fills. Errors maps each field's tab number to
 * its latest message and drives the red or white colouring, while TabIndex routes barcodes, focus
 * moves and field hints.
 */
#region Includes
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Views;
using Xamarin.Forms;
#endregion

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Receives scanner input through IBarcodeListener.BarcodeScanned and exposes one bindable
    /// property per grading field (strings, plus the bool FatDist). Each setter stores the value
    /// and raises PropertyChanged with the property's own name, so the view refreshes without
    /// further calls.
    /// </summary>
    public class MSAGradingPageModel : BasePageModel, IBarcodeListener
    {
        //Variables
        #region Variables

        #region Private Variables
        private bool m_blnScannerBusy;

        /// <summary>
        /// Bounds used by IncrementIndex. An index from 1 to 17 is raised by one, so 17 moves on to
        /// 18. Any index outside the range, such as 18 or 0, becomes 0.
        /// </summary>
        private int intMinTabIndex = 1;
        private int intMaxTabIndex = 17;

        /// <summary>
        /// Grid holding the entry, picker and checkbox controls. Controls are found by matching
        /// View.TabIndex against TabIndex, so each field's control must carry the tab number that
        /// its Errors key and description case use.
        /// </summary>
        private Grid m_objMainGrid;
        /// <summary>
        /// Tab number of the selected field, starting at the kill number field (1). It is also the
        /// key into Errors and selects the branch taken in ProcessBarcode and SetFieldDescription.
        /// </summary>
        private int m_intTabIndex = 1;
        /// <summary>
        /// Typed as object because it may hold a CustomPicker, an SfCheckBox, a CustomEntry or
        /// null. The helpers test the runtime type before touching it.
        /// </summary>
        private object m_objControl;

        private List<string> m_listMCList = new List<string> { };

        private string m_strKillNumber = "";

        private string m_strDNA = "";

        private string m_strHumpHeight = "";

        private string m_strEMA = "";

        /// <summary>
        /// Stays null until SetConfigAsync builds it from the MsaOSSSelectionList config. VerifyOSS
        /// calls Contains on it, so validation must follow a completed config load.
        /// </summary>
        private List<string> m_arrOSSList;
        /// <summary>
        /// Unlike the other text fields it starts as null rather than empty. VerifyOSS treats null
        /// as not in the list.
        /// </summary>
        private string m_strOSS;

        private string m_strAUSMB = "";

        private string m_strMSAMB = "";

        private string m_strMC = "";

        private string m_strFC = "";

        private string m_strHidePD = "";

        private string m_strRibFat = "";

        /// <summary>
        /// Starts at 10 on a fresh page, but ClearData sets it to empty, so the field is blank
        /// after a clear.
        /// </summary>
        private string m_strRib = "10";

        private string m_strGrade = "";

        private string m_strPHU = "";

        private string m_strTemp = "";

        private string m_strFailMisc = "";

        /// <summary>
        /// Held as a bool, so it takes no part in the empty-field and numeric checks of
        /// VerifyGrade.
        /// </summary>
        private bool m_blnFatDist;

        /// <summary>
        /// Not validated or saved by this class. GetCarcassData copies it from the kill record, and
        /// GetGrade replaces it with the grade from the web service or with the default grade.
        /// </summary>
        private string m_strPBR = "";

        /// <summary>
        /// Single status line for the page. It carries field descriptions, validation errors,
        /// progress text and success messages, each overwriting the last.
        /// </summary>
        private string m_strMessageError = "";

        /// <summary>
        /// Outcome of the last VerifyGrade run. ResetError sets it true and any failing check sets
        /// it false; nothing within a run sets it back to true.
        /// </summary>
        private bool m_blVerifyGradeData = true;

        /// <summary>
        /// Raw config strings keyed by config name, such as "15,350" for MsaHumpMinMaxRange.
        /// SetConfigAsync fills it with Dictionary.Add, which throws on a key already present, so a
        /// second load on the same instance throws at its first key.
        /// </summary>
        private Dictionary<string, string> m_dicConfigs = new Dictionary<string, string> { };

        /// <summary>
        /// Maps a field's tab number to its last validation message; key 0 holds the empty-field
        /// message. An empty string and a missing key both count as valid when controls are
        /// coloured, and ResetAllFields replaces the whole dictionary.
        /// </summary>
        private Dictionary<int, string> m_dicErrors = new Dictionary<int, string>();

        private Color m_colLotColour = Color.Red;

        /// <summary>
        /// -1 means no lot is attached to the loaded kill. SetLotButton and LotCommand both test
        /// for values above -1.
        /// </summary>
        private long m_lngLotID = -1;
        #endregion

        #region Public Variables
        /// <summary>
        /// Invoked by the scanner. It is async void, so callers cannot await it. The flag is set
        /// before the first await, so a second scan arriving while this one runs finds it true and
        /// is dropped. The finally block clears the flag even if processing throws, and the
        /// symbology name is passed on unchanged.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Every control lookup, recolouring pass and focus move goes through this grid's Children.
        /// Several methods throw or do nothing while it is null.
        /// </summary>
        public Grid MainGrid
        {
            get => m_objMainGrid;
            set
            {
                m_objMainGrid = value;
                RaisePropertyChanged(nameof(MainGrid));
            }
        }
        /// <summary>
        /// Setting this only records the index and notifies bindings; it neither moves focus nor
        /// recolours any control.
        /// </summary>
        public int TabIndex
        {
            get => m_intTabIndex;
            set
            {
                m_intTabIndex = value;
                RaisePropertyChanged(nameof(TabIndex));
            }
        }

        public object CurrentControl
        {
            get => m_objControl;
            set
            {
                m_objControl = value;
                RaisePropertyChanged(nameof(CurrentControl));
            }
        }

        /// <summary>
        /// Built from MsaMCSelectionList by SetConfigAsync and used by VerifyMC for exact string
        /// matching.
        /// </summary>
        public List<string> MCList
        {
            get => m_listMCList;
            set
            {
                m_listMCList = value;
                RaisePropertyChanged(nameof(MCList));
            }
        }
        public string KillNumber
        {
            get => m_strKillNumber;
            set
            {
                m_strKillNumber = value;
                RaisePropertyChanged(nameof(KillNumber));
            }
        }
        public string DNA
        {
            get => m_strDNA;
            set
            {
                m_strDNA = value;
                RaisePropertyChanged(nameof(DNA));
            }
        }
        public string HumpHeight
        {
            get => m_strHumpHeight;
            set
            {
                m_strHumpHeight = value;
                RaisePropertyChanged(nameof(HumpHeight));
            }
        }
        public string EMA
        {
            get => m_strEMA;
            set
            {
                m_strEMA = value;
                RaisePropertyChanged(nameof(EMA));
            }
        }
        public List<string> OSSList
        {
            get => m_arrOSSList;
            set
            {
                m_arrOSSList = value;
                RaisePropertyChanged(nameof(OSSList));
            }
        }

        public string OSS
        {
            get => m_strOSS;
            set
            {
                m_strOSS = value;
                RaisePropertyChanged(nameof(OSS));
            }
        }

        public string AUSMB
        {
            get => m_strAUSMB;
            set
            {
                m_strAUSMB = value;
                RaisePropertyChanged(nameof(AUSMB));
            }
        }

        public string MSAMB
        {
            get => m_strMSAMB;
            set
            {
                m_strMSAMB = value;
                RaisePropertyChanged(nameof(MSAMB));
            }
        }

        public string MC
        {
            get => m_strMC;
            set
            {
                m_strMC = value;
                RaisePropertyChanged(nameof(MC));
            }
        }

        public string FC
        {
            get => m_strFC;
            set
            {
                m_strFC = value;
                RaisePropertyChanged(nameof(FC));
            }
        }

        public string HidePD
        {
            get => m_strHidePD;
            set
            {
                m_strHidePD = value;
                RaisePropertyChanged(nameof(HidePD));
            }
        }

        public string RibFat
        {
            get => m_strRibFat;
            set
            {
                m_strRibFat = value;
                RaisePropertyChanged(nameof(RibFat));
            }
        }

        public string Rib
        {
            get => m_strRib;
            set
            {
                m_strRib = value;
                RaisePropertyChanged(nameof(Rib));
            }
        }

        public string Grade
        {
            get => m_strGrade;
            set
            {
                m_strGrade = value;
                RaisePropertyChanged(nameof(Grade));
            }
        }

        public string PHU
        {
            get => m_strPHU;
            set
            {
                m_strPHU = value;
                RaisePropertyChanged(nameof(PHU));
            }
        }

        public string Temp
        {
            get => m_strTemp;
            set
            {
                m_strTemp = value;
                RaisePropertyChanged(nameof(Temp));
            }
        }

        public string FailMisc
        {
            get => m_strFailMisc;
            set
            {
                m_strFailMisc = value;
                RaisePropertyChanged(nameof(FailMisc));
            }
        }

        public bool FatDist
        {
            get => m_blnFatDist;
            set
            {
                m_blnFatDist = value;
                RaisePropertyChanged(nameof(FatDist));
            }
        }

        public string PBR
        {
            get => m_strPBR;
            set
            {
                m_strPBR = value;
                RaisePropertyChanged(nameof(PBR));
            }
        }

        public string MessageError
        {
            get => m_strMessageError;
            set
            {
                m_strMessageError = value;
                RaisePropertyChanged(nameof(MessageError));
            }
        }

        public bool VerifyGradeData
        {
            get => m_blVerifyGradeData;
            set
            {
                m_blVerifyGradeData = value;
                RaisePropertyChanged(nameof(VerifyGradeData));
            }
        }

        public Dictionary<string, string> Configs
        {
            get => m_dicConfigs;
            set
            {
                m_dicConfigs = value;
                RaisePropertyChanged(nameof(Configs));
            }
        }

        /// <summary>
        /// Replaced by ResetAllFields with a fresh dictionary, so a reference kept to the old one
        /// will not see later entries.
        /// </summary>
        public Dictionary<int, string> Errors
        {
            get => m_dicErrors;
            set
            {
                m_dicErrors = value;
                RaisePropertyChanged(nameof(Errors));
            }
        }

        public Color LotColour
        {
            get => m_colLotColour;
            set
            {
                m_colLotColour = value;
                RaisePropertyChanged(nameof(LotColour));
            }
        }

        public long LotID
        {
            get => m_lngLotID;
            set
            {
                m_lngLotID = value;
                RaisePropertyChanged(nameof(LotID));
            }
        }
        #endregion

        #endregion

        #region Public Methods
        /// <summary>
        /// Moves the selection to the next tab. The index is advanced first, then the first grid
        /// child with that TabIndex becomes CurrentControl and receives focus. If no child has it,
        /// CurrentControl becomes null and nothing is focused. The old control keeps its colours,
        /// and any exception ends up in MessageError instead of reaching the caller.
        /// </summary>
        public void GetNextControl()
        {
            try
            {
                if (MainGrid is null)
                {
                    throw new AlertException("Please Enter a valid value!");
                }

                // Trace: 16 gives 17, 17 gives 18, 18 gives 0, and 0 stays 0 on later calls, since
                // IncrementIndex only steps indexes from 1 to 17.
                IncrementIndex();
                
                // View.TabIndex is compared for every child, labels included. If two children
                // share the number, the first in Children order wins.
                CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == TabIndex);

                if (CurrentControl != null)
                {
                    Focus(CurrentControl);
                }
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
            }
        }

        /// <summary>
        /// Called when the user picks a field. The outgoing control is repainted from its error
        /// state first, because the lookup uses TabIndex, which still holds that control's number
        /// until SetFieldSelected replaces it. Reversing the steps would paint the outgoing control
        /// by the new field's error. Then the new control is highlighted and its description shown.
        /// </summary>
        public void SetCurrentControl(object objSender)
        {
            if (CurrentControl != null)
            {
                // A missing key means the field has not been checked since Errors was last
                // replaced, and it is painted the same as a passed check.
                if (Errors.ContainsKey(TabIndex))
                {
                    if (!string.IsNullOrWhiteSpace(Errors[TabIndex]))
                    {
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
            // Only a picker, checkbox or entry updates CurrentControl and TabIndex here; any other
            // sender leaves both as they were.
            SetFieldSelected(objSender);
            // Can throw when a config key needed for the hint is absent, and nothing in this
            // method catches it.
            SetFieldDescription();
        }

        /// <summary>
        /// Shows a single field's failure, and acts only when the current tab has a non-empty
        /// error. It clears the status, paints the given control red, shows that field's message
        /// alone and returns focus to the control. With no error for the tab it changes nothing.
        /// ResetError here also sets VerifyGradeData back to true.
        /// </summary>
        public void SetCurrentControlError(object objSender)
        {
            if (Errors.ContainsKey(TabIndex))
            {
                if (!string.IsNullOrWhiteSpace(Errors[TabIndex]))
                {
                    ResetError();
                    SetFieldError(objSender);
                    MessageError = Errors[TabIndex];
                    Focus(objSender);
                }
            }
        }

        /// <summary>
        /// Marks a field as passed: paints it white, blanks an existing error entry without adding
        /// a new key, and takes focus away from the control.
        /// </summary>
        public void SetCurrentControlValid(object objSender)
        {
            SetFieldValid(objSender);
            if (Errors.ContainsKey(TabIndex))
            {
                Errors[TabIndex] = "";
            }
            UnFocus(objSender);
        }

        /// <summary>
        /// Applies the same light blue highlight as SetFieldSelected, but leaves CurrentControl and
        /// TabIndex unchanged.
        /// </summary>
        public void SetCurrentControlActive(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                ((Custom_Classes.CustomPicker)objSender).BackgroundColor = Color.LightBlue;
                ((Custom_Classes.CustomPicker)objSender).TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).BackgroundColor = Color.LightBlue;
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).TextColor = Color.Black;
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                ((Custom_Classes.CustomEntry)objSender).BackgroundColor = Color.LightBlue;
                ((Custom_Classes.CustomEntry)objSender).TextColor = Color.Black;
            }
        }
        #endregion

        #region Private Methods
        #region Validation
        /// <summary>
        /// Clears only the status line and the pass flag; entries in Errors stay as they are.
        /// </summary>
        public void ResetError()
        {
            VerifyGradeData = true;
            MessageError = "";
        }

        /// <summary>
        /// Runs the full check before saving. Every field check runs even after one fails, since
        /// each rewrites its own Errors entry; stopping early would leave entries from an older run
        /// in place. All controls are then repainted from Errors, and on failure the messages are
        /// joined into MessageError. MainGrid must be set, as its Children are read without a null
        /// test.
        /// </summary>
        public bool VerifyGrade()
        {
            ResetError();
            // HidePD, FailMisc and OSS are not listed here, but an empty value still fails their
            // own checks: float.TryParse rejects an empty string, and OSS must match a list item.
            if (string.IsNullOrWhiteSpace(AUSMB)
                || string.IsNullOrWhiteSpace(DNA)
                || string.IsNullOrWhiteSpace(FC)
                || string.IsNullOrWhiteSpace(Grade)
                || string.IsNullOrWhiteSpace(HumpHeight)
                || string.IsNullOrWhiteSpace(KillNumber)
                || string.IsNullOrWhiteSpace(Temp)
                || string.IsNullOrWhiteSpace(MSAMB)
                || string.IsNullOrWhiteSpace(MC)
                || string.IsNullOrWhiteSpace(EMA)
                || string.IsNullOrWhiteSpace(PHU)
                || string.IsNullOrWhiteSpace(Rib)
                || string.IsNullOrWhiteSpace(RibFat))
            {
                VerifyGradeData = false;
                // Key 0 is not tied to a single field. On a failed run its text is joined into
                // MessageError along with the per-field messages.
                Errors[0] = "Some Fields Are Empty. ";
            }
            // Each range check reads Configs and may throw AlertException when a key is missing.
            // That exception leaves VerifyGrade before the repaint and message steps.
            if (!VerifyDNA())
            {
                VerifyGradeData = false;
            }
            if (!VerifyHumpHeight())
            {
                VerifyGradeData = false;
            }
            if (!VerifyEMA())
            {
                VerifyGradeData = false;
            }
            if (!VerifyOSS())
            {
                VerifyGradeData = false;
            }
            if (!VerifyAUSMB())
            {
                VerifyGradeData = false;
            }
            if (!VerifyMSAMB())
            {
                VerifyGradeData = false;
            }
            if (!VerifyMC())
            {
                VerifyGradeData = false;
            }
            if (!VerifyFC())
            {
                VerifyGradeData = false;
            }
            if (!VerifyHidePD())
            {
                VerifyGradeData = false;
            }
            if (!VerifyRibFat())
            {
                VerifyGradeData = false;
            }
            if (!VerifyRib())
            {
                VerifyGradeData = false;
            }
            if (!VerifyGradeCode())
            {
                VerifyGradeData = false;
            }
            if (!VerifyPHU())
            {
                VerifyGradeData = false;
            }
            if (!VerifyLoinTemp())
            {
                VerifyGradeData = false;
            }
            if (!VerifyFailMisc())
            {
                VerifyGradeData = false;
            }
            //Change Colours
            int intIndex = 1;
            // intIndex starts at 1 and is updated only for pickers, checkboxes and entries, so a
            // label reuses the previous control's number. This has no effect, because
            // SetFieldError and SetFieldValid ignore other types. Example: an entry with TabIndex
            // 4 whose Errors[4] reads "EMA Is Not Numeric. " turns red, while one whose key is
            // absent turns white.
            foreach (var objControl in MainGrid.Children)
            {
                if (objControl is Custom_Classes.CustomPicker)
                {
                    intIndex = ((Custom_Classes.CustomPicker)objControl).TabIndex;
                }
                else if (objControl is Syncfusion.XForms.Buttons.SfCheckBox)
                {
                    intIndex = ((Syncfusion.XForms.Buttons.SfCheckBox)objControl).TabIndex;
                }
                else if (objControl is Custom_Classes.CustomEntry)
                {
                    intIndex = ((Custom_Classes.CustomEntry)objControl).TabIndex;
                }
                
                if (Errors.ContainsKey(intIndex))
                {
                    if (!string.IsNullOrWhiteSpace(Errors[intIndex]))
                    {
                        SetFieldError(objControl);
                    }
                    else
                    {
                        SetFieldValid(objControl);
                    }
                }
                else
                {
                    SetFieldValid(objControl);
                }
            }

            // Messages are appended in the dictionary's enumeration order, and empty entries add
            // nothing. Example: if EMA is 200 with the default "20,150" and that is the only
            // message present, the line reads "Data Entry Error: EMA Is Not Between 20 To 150. ".
            if (!VerifyGradeData)
            {
                MessageError = "Data Entry Error: ";
                foreach (var keyValue in Errors)
                {
                    MessageError += keyValue.Value;
                }
            }

            return VerifyGradeData;
        }

        /// <summary>
        /// Kill numbers are only checked for being parseable. Anything float.TryParse accepts under
        /// the current culture, such as "12.5", passes, and no range is applied. Its entry is key
        /// 1.
        /// </summary>
        public bool VerifyKillNumber()
        {
            if (!IsNumeric(KillNumber))
            {
                Errors[1] = "Kill Number Is Not Numeric. ";
                return false;
            }
            Errors[1] = string.Empty;
            return true;
        }
        /// <summary>
        /// Shows the pattern shared by the range checks: parse test, convert, read min and max from
        /// the config string, compare inclusively, then write the result to the field's key (here
        /// 2). A non-numeric value returns before GetMinMax, so a missing config key only throws
        /// once the value parses.
        /// </summary>
        public bool VerifyDNA()
        {
            if (!IsNumeric(DNA))
            {
                Errors[2] = "DNA Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(DNA);
            // The bounds are long because the default "1,9999999999" exceeds the int range.
            long lngMinDNA = GetMinMax("MsaDNAMinMaxRange", 0);
            long lngMaxDNA = GetMinMax("MsaDNAMinMaxRange", 1);
            if (dblValue < lngMinDNA || dblValue > lngMaxDNA)
            {
                Errors[2] = "DNA Is Not Between " + lngMinDNA + " and " + lngMaxDNA + ". ";
                return false;
            }
            Errors[2] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Loin temperature must carry exactly one digit after the point before its range is
        /// tested: "12.5" passes, while "12" and "12.50" fail. GetCarcassData formats stored
        /// temperatures with "N1", which gives one decimal digit.
        /// </summary>
        public bool VerifyLoinTemp()
        {
            if (!IsNumeric(Temp))
            {
                Errors[15] = "Loin Temp Is Not Numeric. ";
                return false;
            }

            if (HowManyDecimals(Temp) != 1)
            {
                Errors[15] = "Loin Temp allows only 1 decimal places. ";
                return false;
            }
            float dblValue = Convert.ToSingle(Temp);
            long lngMinLoinTemp = GetMinMax("MsaLoinTempMinMaxRange", 0);
            long lngMaxLoinTemp = GetMinMax("MsaLoinTempMinMaxRange", 1);
            // With the default "0,16", 16.0 passes and 16.1 fails, because the comparison is
            // inclusive at both ends.
            if (dblValue < lngMinLoinTemp || dblValue > lngMaxLoinTemp)
            {
                Errors[15] = "Loin Temp Is Not Between " + lngMinLoinTemp + " and " + lngMaxLoinTemp + ". ";
                return false;
            }
            Errors[15] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 4. The value is compared as a float against whole-number bounds, so with the default
        /// "20,150", 150 passes and 150.5 fails.
        /// </summary>
        public bool VerifyEMA()
        {
            if (!IsNumeric(EMA))
            {
                Errors[4] = "EMA Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(EMA);
            long lngMinEMA = GetMinMax("MsaEMAMinMaxRange", 0);
            long lngMaxEMA = GetMinMax("MsaEMAMinMaxRange", 1);
            if (dblValue < lngMinEMA || dblValue > lngMaxEMA)
            {
                Errors[4] = "EMA Is Not Between " + lngMinEMA + " To " + lngMaxEMA + ". ";
                return false;
            }
            Errors[4] = string.Empty;
            return true;
        }

        /// <summary>
        /// Key 3. After the numeric test, the text goes through Converters.ConvertToInteger and the
        /// resulting int is compared against the bounds (default 15 and 350).
        /// </summary>
        public bool VerifyHumpHeight()
        {
            if (!IsNumeric(HumpHeight))
            {
                Errors[3] = "Hump Height Is Not Numeric. ";
                return false;
            }
            int intHumpHeight = Converters.ConvertToInteger(HumpHeight);
            
            long lngMinHump = GetMinMax("MsaHumpMinMaxRange", 0);
            long lngMaxHump = GetMinMax("MsaHumpMinMaxRange", 1);
            if (intHumpHeight < lngMinHump || intHumpHeight > lngMaxHump)
            {
                Errors[3] = "Hump Height Is Not Between " + lngMinHump + " and " + lngMaxHump + ". ";
                return false;
            }
            Errors[3] = string.Empty;
            return true;
        }

        /// <summary>
        /// Key 5. Membership is an exact string match against the configured list, so "100" passes
        /// but " 100" or "100.0" does not, and a null OSS is simply not found. The error message
        /// lists the raw config string.
        /// </summary>
        public bool VerifyOSS()
        {
            if (!OSSList.Contains(OSS))
            {
                Errors[5] = "OSS Is Not One of " + Configs["MsaOSSSelectionList"] + ". ";
                return false;
            }
            Errors[5] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 8, matched the same way as OSS. List.Contains uses ordinal, case-sensitive equality,
        /// so "1a" fails against "1A".
        /// </summary>
        public bool VerifyMC()
        {
            if (!MCList.Contains(MC))
            {
                Errors[8] = "Meat Colour Is Not One of " + Configs["MsaMCSelectionList"] + ". ";
                return false;
            }
            Errors[8] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 9, with default bounds of 0 to 9.
        /// </summary>
        public bool VerifyFC()
        {
            if (!IsNumeric(FC))
            {
                Errors[9] = "Fat Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(FC);
            long lngMinFC = GetMinMax("MsaFCMinMaxRange", 0);
            long lngMaxFC = GetMinMax("MsaFCMinMaxRange", 1);
            if (dblValue < lngMinFC || dblValue > lngMaxFC)
            {
                Errors[9] = "Fat Colour Is Not Between " + lngMinFC + " To " + lngMaxFC + ". ";
                return false;
            }
            Errors[9] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 14. pH needs exactly two decimal digits, so "5.70" passes and "5.7" fails;
        /// GetCarcassData formats with "N2" to match. The bounds are fractional (default
        /// "5.2,7.3"), which is why they are read with GetMinMaxDouble: "7.30" passes and "7.31"
        /// fails.
        /// </summary>
        public bool VerifyPHU()
        {
            if (!IsNumeric(PHU))
            {
                Errors[14] = "PH Is Not Numeric. ";
                return false;
            }

            if (HowManyDecimals(PHU) != 2)
            {
                Errors[14] = "PH allows only 2 decimal places. ";
                return false;
            }
            double dblValue = Convert.ToDouble(PHU);
            double dblMinPHU = GetMinMaxDouble("MsaPHUMinMaxRange", 0);
            double dblMaxPHU = GetMinMaxDouble("MsaPHUMinMaxRange", 1);
            if (dblValue < dblMinPHU || dblValue > dblMaxPHU)
            {
                Errors[14] = "PH Is Not Between " + dblMinPHU + " To " + dblMaxPHU + ". ";
                return false;
            }
            Errors[14] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 6, with default bounds of 0 to 9. SaveGradeData later sends this value as a decimal.
        /// </summary>
        public bool VerifyAUSMB()
        {
            if (!IsNumeric(AUSMB))
            {
                Errors[6] = "AUS MB Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(AUSMB);
            long lngMinAUSMB = GetMinMax("MsaAusMBMinMaxRange", 0);
            long lngMaxAUSMB = GetMinMax("MsaAusMBMinMaxRange", 1);
            if (dblValue < lngMinAUSMB || dblValue > lngMaxAUSMB)
            {
                Errors[6] = "AUS MB Is Not Between " + lngMinAUSMB + " To " + lngMaxAUSMB + ". ";
                return false;
            }
            Errors[6] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 7. The range is tested before divisibility, so the range message wins. With the
        /// default "100,1190", 455 fails as not divisible by 10, while 1200 fails on range first.
        /// </summary>
        public bool VerifyMSAMB()
        {
            if (!IsNumeric(MSAMB))
            {
                Errors[7] = "MB Is Not Numeric. ";
                return false;
            }
            int intMB = Converters.ConvertToInteger(MSAMB);
            long lngMinMSAMB = GetMinMax("MsaMsaMBMinMaxRange", 0);
            long lngMaxMSAMB = GetMinMax("MsaMsaMBMinMaxRange", 1);
            if (intMB < lngMinMSAMB || intMB > lngMaxMSAMB)
            {
                Errors[7] = "MB Is Not Between " + lngMinMSAMB + " To " + lngMaxMSAMB + ". ";
                return false;
            }
            if (intMB % 10 != 0)
            {
                Errors[7] = "MB Is Not Divisible by 10. ";
                return false;
            }
            Errors[7] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 11, with default bounds of 0 to 60.
        /// </summary>
        public bool VerifyRibFat()
        {
            if (!IsNumeric(RibFat))
            {
                Errors[11] = "Rib Fat Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(RibFat);

            long lngMinRibFat = GetMinMax("MsaRibFatMinMaxRange", 0);
            long lngMaxRibFat = GetMinMax("MsaRibFatMinMaxRange", 1);
            if (dblValue < lngMinRibFat || dblValue > lngMaxRibFat)
            {
                Errors[11] = "Rib Fat Is Not Between " + lngMinRibFat + " To " + lngMaxRibFat + ". ";
                return false;
            }
            Errors[11] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 12, with default bounds of 5 to 14.
        /// </summary>
        public bool VerifyRib()
        {
            if (!IsNumeric(Rib))
            {
                Errors[12] = "Rib Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(Rib);

            long lngMinRib = GetMinMax("MsaRibMinMaxRange", 0);
            long lngMaxRib = GetMinMax("MsaRibMinMaxRange", 1);
            if (dblValue < lngMinRib || dblValue > lngMaxRib)
            {
                Errors[12] = "Rib Is Not Between " + lngMinRib + " To " + lngMaxRib + ". ";
                return false;
            }
            Errors[12] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 13, with default bounds of 0 to 999999999.
        /// </summary>
        public bool VerifyGradeCode()
        {
            if (!IsNumeric(Grade))
            {
                Errors[13] = "Grade Code Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(Grade);

            long lngMinGradeCode = GetMinMax("MsaGradeCodeMinMaxRange", 0);
            long lngMaxGradeCode = GetMinMax("MsaGradeCodeMinMaxRange", 1);
            if (dblValue < lngMinGradeCode || dblValue > lngMaxGradeCode)
            {
                Errors[13] = "Grade Code Is Not Between " + lngMinGradeCode + " To " + lngMaxGradeCode + ". ";
                return false;
            }
            Errors[13] = string.Empty;
            return true;
        }
        
        /// <summary>
        /// Key 10, with default bounds of 0 to 4.
        /// </summary>
        public bool VerifyHidePD()
        {
            if (!IsNumeric(HidePD))
            {
                Errors[10] = "Hide PD Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(HidePD);

            long lngMinHidePD = GetMinMax("MsaHidePDMinMaxRange", 0);
            long lngMaxHidePD = GetMinMax("MsaHidePDMinMaxRange", 1);
            if (dblValue < lngMinHidePD || dblValue > lngMaxHidePD)
            {
                Errors[10] = "Hide PD Is Not Between " + lngMinHidePD + " To " + lngMaxHidePD + ". ";
                return false;
            }
            Errors[10] = string.Empty;
            return true;
        }

        /// <summary>
        /// Key 16, with default bounds of 0 to 3. An empty value fails the numeric test.
        /// </summary>
        public bool VerifyFailMisc()
        {
            if (!IsNumeric(FailMisc))
            {
                Errors[16] = "Fail Misc Is Not Numeric. ";
                return false;
            }
            float dblValue = Convert.ToSingle(FailMisc);

            long lngMinFailMisc = GetMinMax("MsaFailMiscMinMaxRange", 0);
            long lngMaxFailMisc = GetMinMax("MsaFailMiscMinMaxRange", 1);
            if (dblValue < lngMinFailMisc || dblValue > lngMaxFailMisc)
            {
                Errors[16] = "Fail Misc Is Not Between " + lngMinFailMisc + " To " + lngMaxFailMisc + ". ";
                return false;
            }
            Errors[16] = string.Empty;
            return true;
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Handles a scan according to the selected tab. Tab 1 treats it as a kill number and loads
        /// the carcass, tab 2 stores it as the DNA value, and other tabs ignore it. Failures are
        /// shown in MessageError, and the loading screen started here is closed in finally whatever
        /// happens.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                if (TabIndex == 1)
                {
                    // The test looks for an L or R anywhere in the barcode, but only the first
                    // character is dropped: "L12345" becomes "12345". The test is case-sensitive.
                    if (strBarcode.Contains("L") || strBarcode.Contains("R"))
                    {
                        KillNumber = strBarcode.Substring(1, strBarcode.Length - 1);
                    }
                    else
                    {
                        KillNumber = strBarcode;
                    }

                    // GetCarcassData may throw when the kill is not found. The catch below then
                    // shows that message and EmitSuccess is skipped.
                    if (VerifyKillNumber())
                    {
                        GetCarcassData();
                        EmitSuccess();
                    }
                    else
                    {
                        // An invalid number puts the kill number field (tab 1) in error colour,
                        // shows its message and focuses it.
                        if (MainGrid is null)
                        {
                            throw new AlertException("Please Enter a valid value!");
                        }

                        CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == 1);
                        SetCurrentControlError(CurrentControl);
                    }
                }
                else if (TabIndex == 2)
                {
                    // The scanned text replaces DNA as it is, with no prefix stripping, and is
                    // then range-checked.
                    DNA = strBarcode;
                    if (VerifyDNA())
                    {
                        EmitSuccess();
                    }
                    else
                    {
                        if (MainGrid is null)
                        {
                            throw new AlertException("Please Enter a valid value!");
                        }

                        CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == 2);
                        SetCurrentControlError(CurrentControl);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Steps TabIndex through its setter, so bindings see each change.
        /// </summary>
        private void IncrementIndex()
        {
            if (TabIndex >= intMinTabIndex && TabIndex <= intMaxTabIndex)
            {
                TabIndex++;
            }
            else
            {
                TabIndex = 0;
            }
        }

        /// <summary>
        /// Only the three supported control types are focused; null or any other object is ignored.
        /// The colouring helpers below use the same test-and-cast pattern.
        /// </summary>
        private void Focus(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                ((Custom_Classes.CustomPicker)objSender).Focus();
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).Focus();
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                ((Custom_Classes.CustomEntry)objSender).Focus();
            }
        }

        private void UnFocus(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                ((Custom_Classes.CustomPicker)objSender).Unfocus();
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).Unfocus();
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                ((Custom_Classes.CustomEntry)objSender).Unfocus();
            }
        }

        /// <summary>
        /// Decides whether a value is numeric for every field check. It uses float.TryParse with
        /// the current culture, so null and empty give false, while exponent text such as "1e3"
        /// gives true.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            return float.TryParse(s, out _);
        }
        /// <summary>
        /// Counts the characters after the first ".": "7.30" gives 2 and "7" gives 0. Null input
        /// would throw, so callers run IsNumeric first, which rejects null.
        /// </summary>
        public static int HowManyDecimals(string s)
        {
            if (s.IndexOf(".") == -1)
            {
                return 0;
            }

            return s.Substring(s.IndexOf(".") + 1).Length;
        }
        #endregion

        #region Config Methods
        /// <summary>
        /// Loads every range and list this page uses into Configs. For each key it reads
        /// App.Database; a missing entry is created with a default value through DBSQLConfig on the
        /// SQL connection, and that new object is used at once. A blank value throws
        /// AlertException, which stops the load so later keys never reach Configs. Selection lists
        /// are built right after their key is added, since GetSelectionList reads from Configs.
        /// </summary>
        private async Task SetConfigAsync()
        {
            Config tempConfig = null;

            //Grading
            tempConfig = App.Database.GetConfig("MsaDNAMinMaxRange");
            if (tempConfig is null)
            {
                // Defaults use the "min,max" form that GetMinMax splits on the comma: here index 0
                // gives 1 and index 1 gives 9999999999.
                tempConfig = await InsertConfigAsync("MsaDNAMinMaxRange", "1,9999999999", "MsaDNAMinMaxRange: The maximum and minimum  range for the MSA Grading DNA field.");
            }
            // Only a blank value is rejected here. A value without a comma is accepted and only
            // fails later, when GetMinMax asks for index 1 of the split.
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaHumpMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaHumpMinMaxRange", "15,350", "MsaHumpMinMaxRange: The maximum and minimum  range for the MSA Hump Cold field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaEMAMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaEMAMinMaxRange", "20,150", "MsaEMAMinMaxRange: The maximum and minimum  range for the MSA EMA field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaOSSSelectionList");
            if (tempConfig is null)
            {
                // Selection lists are plain comma-separated items; this default yields 19 items,
                // from "100" to "590".
                tempConfig = await InsertConfigAsync("MsaOSSSelectionList", "100,110,120,130,140,150,160,170,180,190,200,230,250,280,300,350,400,500,590", "MsaOSSSelectionList: A list of allowed selections for the MSA Grading Ossification Field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);
            OSSList = GetSelectionList("MsaOSSSelectionList");

            tempConfig = App.Database.GetConfig("MsaAusMBMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaAusMBMinMaxRange", "0,9", "MsaAusMBMinMaxRange: The maximum and minimum  range for the MSA Aus Marbling field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaMsaMBMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaMsaMBMinMaxRange", "100,1190", "MsaMsaMBMinMaxRange: The maximum and minimum  range for the MSA Marbling field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaMCSelectionList");
            if (tempConfig is null)
            {
                // Meat colour items include text such as "1A", so they are matched as strings
                // rather than parsed.
                tempConfig = await InsertConfigAsync("MsaMCSelectionList", "1A,1B,1C,2,3,4,5,6,7", "MsaMCSelectionList: A list of allowed selections for the MSA Meat Colour Field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);
            MCList = GetSelectionList("MsaMCSelectionList");

            tempConfig = App.Database.GetConfig("MsaFCMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaFCMinMaxRange", "0,9", "MsaFCMinMaxRange: The maximum and minimum  range for the MSA Fat Colour field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaRibFatMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaRibFatMinMaxRange", "0,60", "MsaRibFatMinMaxRange: The maximum and minimum  range for the MSA Rib Fat field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaPHUMinMaxRange");
            if (tempConfig is null)
            {
                // These bounds are fractional, so this key is read through GetMinMaxDouble.
                tempConfig = await InsertConfigAsync("MsaPHUMinMaxRange", "5.2,7.3", "MsaPHUMinMaxRange: The maximum and minimum  range for the MSA PHU field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaLoinTempMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaLoinTempMinMaxRange", "0,16", "MsaLoinTempMinMaxRange: The maximum and minimum  range for the MSA Loin Temp field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaRibMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaRibMinMaxRange", "5,14", "MsaRibMinMaxRange: The maximum and minimum  range for the MSA Rib field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaGradeCodeMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaGradeCodeMinMaxRange", "0,999999999", "MsaGradeCodeMinMaxRange: The maximum and minimum  range for the MSA Grade Code field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaHidePDMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaHidePDMinMaxRange", "0,4", "MsaHidePDMinMaxRange: The maximum and minimum  range for the MSA Hide PD field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaFailMiscMinMaxRange");
            if (tempConfig is null)
            {
                tempConfig = await InsertConfigAsync("MsaFailMiscMinMaxRange", "0,3", "MsaFailMiscMinMaxRange: The maximum and minimum  range for the MSA Fail Misc field.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);

            tempConfig = App.Database.GetConfig("MsaDefaultGrade");
            if (tempConfig is null)
            {
                // Holds a single value rather than a range. GetGrade assigns it to PBR whenever no
                // grade comes back.
                tempConfig = await InsertConfigAsync("MsaDefaultGrade", "5", "MsaDefaultGrade: Default Grade.");
            }
            if (string.IsNullOrWhiteSpace(tempConfig.ConfigValue))
            {
                throw new AlertException("The Config Value (" + tempConfig.ConfigKey + ") Is Invalid, Please correct this config value to continue Grading!");
            }
            Configs.Add(tempConfig.ConfigKey, tempConfig.ConfigValue);
        }

        /// <summary>
        /// Builds the config object, inserts it through DBSQLConfig and returns it for use without
        /// reading it back. A result below 1 from the insert is treated as failure and throws.
        /// </summary>
        private async Task<Config> InsertConfigAsync(string strKey, string strVal, string strDesc)
        {
            Config tempConfig = new Config
            {
                ConfigKey = strKey,
                ConfigValue = strVal,
                ConfigDescription = strDesc
            };
            if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, tempConfig) < 1)
            {
                throw new AlertException("Unable to insert Config Value");
            }

            return tempConfig;
        }

        /// <summary>
        /// Reads bound intIndex (0 for min, 1 for max) from a "min,max" config string. Example:
        /// "15,350" splits into "15" and "350", so index 1 gives 350. A key absent from Configs
        /// throws AlertException, and a value with no comma throws IndexOutOfRangeException for
        /// index 1.
        /// </summary>
        private long GetMinMax(string strKey, int intIndex)
        {
            if (!Configs.ContainsKey(strKey))
            {
                throw new AlertException("Config " + strKey + " does not exist, Please input a min and max value in the config table!");
            }

            return Converters.ConvertToLong(Configs[strKey].Split(',')[intIndex]);
        }
        
        private double GetMinMaxDouble(string strKey, int intIndex)
        {
            if (!Configs.ContainsKey(strKey))
            {
                throw new AlertException("Config " + strKey + " does not exist, Please input a min and max value in the config table!");
            }

            return Convert.ToDouble(Configs[strKey].Split(',')[intIndex]);
        }
        
        /// <summary>
        /// Same lookup again, parsed with Convert.ToDecimal.
        /// </summary>
        private decimal GetMinMaxDecimal(string strKey, int intIndex)
        {
            if (!Configs.ContainsKey(strKey))
            {
                throw new AlertException("Config " + strKey + " does not exist, Please input a min and max value in the config table!");
            }

            return Convert.ToDecimal(Configs[strKey].Split(',')[intIndex]);
        }

        /// <summary>
        /// Splits the config string on commas without trimming. So "1A,1B" gives "1A" and "1B", but
        /// "1A, 1B" gives " 1B", which must then be matched with its space.
        /// </summary>
        private List<string> GetSelectionList(string strKey)
        {
            if (!Configs.ContainsKey(strKey))
            {
                throw new AlertException("Config " + strKey + " does not exist, Please input a selection list value in the config table!");
            }

            return Configs[strKey].Split(',').ToList();
        }
        #endregion

        #region MSA Methods
        /// <summary>
        /// Returns every supported control to white and black, drops all errors by replacing
        /// Errors, then reselects the control at the current TabIndex. The new dictionary is in
        /// place before SetCurrentControl runs, so the repaint of that control finds no error. If
        /// no child has the index, CurrentControl becomes null and only the description is updated.
        /// </summary>
        private void ResetAllFields()
        {
            if (MainGrid != null)
            {
                foreach (var objControl in MainGrid.Children)
                {
                    if (objControl is Custom_Classes.CustomPicker)
                    {
                        ((Custom_Classes.CustomPicker)objControl).BackgroundColor = Color.White;
                        ((Custom_Classes.CustomPicker)objControl).TextColor = Color.Black;
                    }
                    else if (objControl is Syncfusion.XForms.Buttons.SfCheckBox)
                    {
                        ((Syncfusion.XForms.Buttons.SfCheckBox)objControl).BackgroundColor = Color.White;
                        ((Syncfusion.XForms.Buttons.SfCheckBox)objControl).TextColor = Color.Black;
                    }
                    else if (objControl is Custom_Classes.CustomEntry)
                    {
                        ((Custom_Classes.CustomEntry)objControl).BackgroundColor = Color.White;
                        ((Custom_Classes.CustomEntry)objControl).TextColor = Color.Black;
                    }
                }
                Errors = new Dictionary<int, string>();
                CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == TabIndex);
                SetCurrentControl(CurrentControl);
                Focus(CurrentControl);
            }
        }

        /// <summary>
        /// Empties every field and returns to the kill number tab. TabIndex must be 1 before
        /// ResetAllFields so that field is selected, and LotID must be -1 before SetLotButton so
        /// the lot button turns red.
        /// </summary>
        private void ClearData()
        {
            AUSMB = "";
            PBR = "";
            DNA = "";
            FC = "";
            HumpHeight = "";
            KillNumber = "";
            Temp = "";
            MSAMB = "";
            MC = "";
            OSS = "";
            EMA = "";
            PHU = "";
            Rib = "";
            RibFat = "";
            Grade = "";
            FailMisc = "";
            HidePD = "";
            FatDist = false;
            TabIndex = 1;
            LotID = -1;
            ResetAllFields();
            SetLotButton();
        }
        /// <summary>
        /// Loads the kill record for KillNumber into the fields. Numeric columns use -1 for "not
        /// set", shown as an empty field, and text columns are copied as they are. The formats line
        /// values up with the checks: "N1" gives loin temperature one decimal digit and "N2" gives
        /// pH two, so a stored 5.7 shows as "5.70". An unknown kill throws AlertException.
        /// </summary>
        private void GetCarcassData()
        {
            if (VerifyKillNumber())
            {
                Kill tempKill = DBSQLKill.GetKill(MyDeclaration.SQLConnectionString, Converters.ConvertToLong(KillNumber));
                if (tempKill == null)
                {
                    throw new AlertException("Kill Number (" + KillNumber + ") cannot be found!");
                }

                // ToString("0") shows AUS MB with no decimal digits, rounding any fraction.
                AUSMB = tempKill.AUSMB > -1 ? tempKill.AUSMB.ToString("0") : "";
                DNA = tempKill.DNABarcode;
                FC = tempKill.FatColour > -1 ? tempKill.FatColour.ToString() : "";
                HumpHeight = tempKill.HumpHeight > -1 ? tempKill.HumpHeight.ToString() : "";
                Temp = tempKill.LoinTemp > -1 ? tempKill.LoinTemp.ToString("N1") : "";
                MSAMB = tempKill.MSAMB > -1 ? tempKill.MSAMB.ToString() : "";
                MC = tempKill.MeatColour;
                OSS = tempKill.OSS > -1 ? tempKill.OSS.ToString() : "";
                EMA =tempKill.EMA > -1 ? tempKill.EMA.ToString() : "";
                PHU = tempKill.PHU > -1 ? tempKill.PHU.ToString("N2") : "";
                Rib = tempKill.Rib > -1 ? tempKill.Rib.ToString() : "";
                RibFat = tempKill.RibFat > -1 ? tempKill.RibFat.ToString() : "";
                FailMisc = tempKill.FailMisc > -1 ? tempKill.FailMisc.ToString() : "";
                HidePD = tempKill.HidePullerDamage > -1 ? tempKill.HidePullerDamage.ToString() : "";
                FatDist = tempKill.FatDist;
                Grade = tempKill.GradeCode;
                PBR = tempKill.PBR;
                LotID = tempKill.LotID;
                // Repaints all controls and clears Errors after the fields change, so colours from
                // the previous kill do not remain.
                ResetAllFields();
            }
            else
            {
                if (MainGrid is null)
                {
                    throw new AlertException("Please Enter a valid value!");
                }

                // With an invalid number, field 1 is shown in error and the exception carries its
                // message to the caller's catch; SetLotButton is not reached.
                CurrentControl = MainGrid.Children.FirstOrDefault(t => t.TabIndex == 1);
                SetCurrentControlError(CurrentControl);
                throw new Exception(MessageError);
            }
            // Runs only after a successful load, turning the lot button green when the kill has a
            // lot.
            SetLotButton();
        }

        /// <summary>
        /// Error colours: red background with white text.
        /// </summary>
        private void SetFieldError(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                ((Custom_Classes.CustomPicker)objSender).BackgroundColor = Color.Red;
                ((Custom_Classes.CustomPicker)objSender).TextColor = Color.White;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).BackgroundColor = Color.Red;
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).TextColor = Color.White;
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                ((Custom_Classes.CustomEntry)objSender).BackgroundColor = Color.Red;
                ((Custom_Classes.CustomEntry)objSender).TextColor = Color.White;
            }
        }

        /// <summary>
        /// Highlights a picked control and makes it current. Taking TabIndex from the control
        /// itself keeps Errors lookups, barcode routing and descriptions tied to the field the user
        /// tapped.
        /// </summary>
        private void SetFieldSelected(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                CurrentControl = objSender;
                TabIndex = ((Custom_Classes.CustomPicker)objSender).TabIndex;
                ((Custom_Classes.CustomPicker)objSender).BackgroundColor = Color.LightBlue;
                ((Custom_Classes.CustomPicker)objSender).TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                CurrentControl = objSender;
                TabIndex = ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).TabIndex;
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).BackgroundColor = Color.LightBlue;
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).TextColor = Color.Black;
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                CurrentControl = objSender;
                TabIndex = ((Custom_Classes.CustomEntry)objSender).TabIndex;
                ((Custom_Classes.CustomEntry)objSender).BackgroundColor = Color.LightBlue;
                ((Custom_Classes.CustomEntry)objSender).TextColor = Color.Black;
            }
        }

        /// <summary>
        /// Neutral colours: white background with black text, the same as ResetAllFields uses.
        /// </summary>
        private void SetFieldValid(object objSender)
        {
            if (objSender is Custom_Classes.CustomPicker)
            {
                ((Custom_Classes.CustomPicker)objSender).BackgroundColor = Color.White;
                ((Custom_Classes.CustomPicker)objSender).TextColor = Color.Black;
            }
            else if (objSender is Syncfusion.XForms.Buttons.SfCheckBox)
            {
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).BackgroundColor = Color.White;
                ((Syncfusion.XForms.Buttons.SfCheckBox)objSender).TextColor = Color.Black;
            }
            else if (objSender is Custom_Classes.CustomEntry)
            {
                ((Custom_Classes.CustomEntry)objSender).BackgroundColor = Color.White;
                ((Custom_Classes.CustomEntry)objSender).TextColor = Color.Black;
            }
        }

        /// <summary>
        /// Green when a lot is attached (LotID above -1), red otherwise.
        /// </summary>
        private void SetLotButton()
        {
            if (LotID > -1)
            {
                LotColour = Color.Green;

            }
            else
            {
                LotColour = Color.Red;
            }
        }

        /// <summary>
        /// Puts a hint for the selected field into MessageError, building ranges from Configs on
        /// each call. Example: tab 3 with the default "15,350" gives "Hump Height (Hump Cold), 15
        /// to 350.". A missing key throws AlertException through GetMinMax, or KeyNotFoundException
        /// for the list cases 5 and 8. The default case leaves the message unchanged.
        /// </summary>
        private void SetFieldDescription()
        {
            switch (TabIndex)
            {
                case 1:
                    MessageError = "Kill Number.";
                    break;
                case 2:
                    MessageError = "DNA Number (EQS Ref), " + GetMinMax("MsaDNAMinMaxRange", 0) + " to " + GetMinMax("MsaDNAMinMaxRange", 1) + ".";
                    break;
                case 3:
                    MessageError = "Hump Height (Hump Cold), " + GetMinMax("MsaHumpMinMaxRange", 0) + " to " + GetMinMax("MsaHumpMinMaxRange", 1) + ".";
                    break;
                case 4:
                    MessageError = "EMA, " + GetMinMax("MsaEMAMinMaxRange", 0) + " to " + GetMinMax("MsaEMAMinMaxRange", 1) + ".";
                    break;
                case 5:
                    MessageError = "OSS (Ossification Cold), List Options: " + Configs["MsaOSSSelectionList"] + ".";
                    break;
                case 6:
                    MessageError = "AUS MB (Aus Marbling), " + GetMinMax("MsaAusMBMinMaxRange", 0) + " to " + GetMinMax("MsaAusMBMinMaxRange", 1) + ".";
                    break;
                case 7:
                    MessageError = "MSA MB (MSA Marbling), Divisible by 10, " + GetMinMax("MsaMsaMBMinMaxRange", 0) + " to " + GetMinMax("MsaMsaMBMinMaxRange", 1) + ".";
                    break;
                case 8:
                    MessageError = "MC (Meat Colour), List Options: " + Configs["MsaMCSelectionList"] + ".";
                    break;
                case 9:
                    MessageError = "FC (Fat Colour), " + GetMinMax("MsaFCMinMaxRange", 0) + " to " + GetMinMax("MsaFCMinMaxRange", 1) + ".";
                    break;
                case 10:
                    MessageError = "Hide PD (Hide Puller Damage), " + GetMinMax("MsaHidePDMinMaxRange", 0) + " to " + GetMinMax("MsaHidePDMinMaxRange", 1) + ".";
                    break;
                case 11:
                    MessageError = "Rib Fat (Rib Fat Cold), " + GetMinMax("MsaRibFatMinMaxRange", 0) + " to " + GetMinMax("MsaRibFatMinMaxRange", 1) + ".";
                    break;
                case 12:
                    MessageError = "Rib, " + GetMinMax("MsaRibMinMaxRange", 0) + " to " + GetMinMax("MsaRibMinMaxRange", 1) + ".";
                    break;
                case 13:
                    MessageError = "Grade (Grade Code), " + GetMinMax("MsaGradeCodeMinMaxRange", 0) + " to " + GetMinMax("MsaGradeCodeMinMaxRange", 1) + ".";
                    break;
                case 14:
                    MessageError = "PHU (pH), " + GetMinMaxDouble("MsaPHUMinMaxRange", 0) + " to " + GetMinMaxDouble("MsaPHUMinMaxRange", 1) + ".";
                    break;
                case 15:
                    MessageError = "Temp (Loin Temp), " + GetMinMax("MsaLoinTempMinMaxRange", 0) + " to " + GetMinMax("MsaLoinTempMinMaxRange", 1) + ".";
                    break;
                case 16:
                    MessageError = "Fail Misc (MSA fail Miscellaneous), " + GetMinMax("MsaFailMiscMinMaxRange", 0) + " to " + GetMinMax("MsaFailMiscMinMaxRange", 1) + ".";
                    break;
                case 17:
                    MessageError = "Fat Dist (Fat Distribution), Y/N.";
                    break;
                case 18:
                    MessageError = "PBR.";
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Writes the checked fields back to the kill record, converting each string to the type
        /// this call passes. The arguments go by position, so their order must match UpdateKill.
        /// PBR is not sent, and the grader code comes from the operator held by
        /// AppSettings.Instance. Any result above 0 counts as success.
        /// </summary>
        private bool SaveGradeData()
        {
            return DBSQLKill.UpdateKill(MyDeclaration.SQLConnectionString,
                Converters.ConvertToLong(KillNumber),
                DNA,
                Converters.ConvertToDecimal(Temp),
                Converters.ConvertToInteger(OSS),
                Converters.ConvertToInteger(EMA),
                Converters.ConvertToInteger(HumpHeight),
                MC,
                Converters.ConvertToInteger(FC),
                Converters.ConvertToDecimal(PHU),
                Converters.ConvertToDecimal(AUSMB),
                Converters.ConvertToInteger(MSAMB),
                Converters.ConvertToLong(RibFat),
                Converters.ConvertToInteger(Rib),
                Converters.ConvertToInteger(Grade),
                Converters.ConvertToInteger(HidePD),
                Converters.ConvertToInteger(FailMisc),
                FatDist,
                AppSettings.Instance.Operator.OperatorMSAGraderCode) > 0;
        }

        /// <summary>
        /// Requests the grade for the kill from the web service and puts it in PBR, falling back to
        /// MsaDefaultGrade. The static WebServiceUri is set before the call. A kill number that is
        /// not a long, a negative reply, or any exception all lead to the default. So a reply of
        /// "7" gives PBR "7", while an empty reply gives the configured default ("5" unless
        /// changed).
        /// </summary>
        private async Task GetGrade()
        {
            int intGrade = -1;
            MessageError = "Waiting for grade...";
            try
            {
                long lngKillNumber;
                if (long.TryParse(KillNumber, out lngKillNumber))
                {
                    PCSWebService.WebServiceUri = AppSettings.Instance.PCSWebServiceOldUrl;
                    // An answer that is no number (no grade for the kill) leaves -1: the default grade.
                    if (!int.TryParse(await PCSWebService.Client.MSAGradingAsync(lngKillNumber), out intGrade))
                        intGrade = -1;

                }
                if (intGrade >= 0)
                {
                    MessageError = "Grade received!";
                    PBR = intGrade.ToString();
                }
                else
                {
                    MessageError = "Grade not found, default grade!";
                    PBR = Configs["MsaDefaultGrade"].ToString();
                }
            }
            catch (Exception)
            {
                MessageError = "Grade not found, default grade!";
                PBR = Configs["MsaDefaultGrade"].ToString();
            }

        }

        #endregion
        #endregion

        #region Commands
        /// <summary>
        /// Handler behind GradeCommand: it validates, confirms the kill exists, saves, then fetches
        /// the grade. With MainGrid null it does nothing, and a failed VerifyGrade leaves that
        /// run's messages in MessageError. Because it is async void, errors are caught here rather
        /// than returned.
        /// </summary>
        private async void GradeData()
        {
            try
            {
                //Grade Carcass
                if (MainGrid != null)
                {
                    ResetError();
                    if (VerifyGrade())
                    {
                        if (!DBSQLKill.CheckKill(MyDeclaration.SQLConnectionString, Converters.ConvertToLong(KillNumber)))
                        {
                            throw new AlertException("Kill Number (" + KillNumber + ") cannot be found!");
                        }

                        // The grade is requested only after the update succeeds. GetGrade at once
                        // replaces the success text with its own progress and result messages.
                        if (SaveGradeData())
                        {
                            MessageError = "Kill Data updated Successfully.";
                            await GetGrade();
                        }
                        else
                        {
                            throw new AlertException("Kill Data Did Not Update Successfully!");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
            }
        }

        /// <summary>
        /// Created once in the constructor, while the other commands are built anew on each
        /// property read.
        /// </summary>
        public Command GradeCommand { get; }
        
        /// <summary>
        /// Resets the status and all fields; any exception is shown in MessageError.
        /// </summary>
        public Command ClearCommand
        {
            get
            {
                return new Command(() =>
                {
                    try
                    {
                        ResetError();
                        ClearData();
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

        /// <summary>
        /// Loads the record for the kill number currently typed in, under a loading screen. An
        /// unknown or invalid number ends as a message.
        /// </summary>
        public Command GetCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        await ScreenLoading("Loading...");
                        ResetError();
                        GetCarcassData();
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

        /// <summary>
        /// Shows a count of graded carcasses. The kill's date is looked up first and GetGradeCount
        /// is asked for that date, so a kill without a date stops with a message.
        /// </summary>
        public Command CountCommand
        {
            get
            {
                return new Command(() =>
                {
                    try
                    {
                        ResetError();
                        if (VerifyKillNumber())
                        {
                            DateTime? tempKillDate = DBSQLKill.GetKillDate(MyDeclaration.SQLConnectionString, Converters.ConvertToLong(KillNumber));
                            if (!tempKillDate.HasValue)
                            {
                                throw new AlertException("Kill Number is Invalid or Kill Date is null!");
                            }
                            int intCount = DBSQLKill.GetGradeCount(MyDeclaration.SQLConnectionString, tempKillDate.Value);
                            MessageError = "Current Carcasses Graded is: " + intCount;
                        }
                        else
                        {
                            throw new AlertException("Please scan a kill number and then press count!");
                        }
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

        /// <summary>
        /// Opens MSALotPageModel with LotID as its init data. Without a lot it only shows a
        /// message.
        /// </summary>
        public Command LotCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        if (LotID > -1)
                        {
                            await CoreMethods.PushPageModel<MSALotPageModel>(LotID);
                        }
                        else
                        {
                            throw new AlertException("Lot ID has not been set!");
                        }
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
            get
            {
                return new Command(async () =>
                {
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
                });
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Re-enables scanning when the page shows. It pairs with ViewIsDisappearing, so scans made
        /// while the page is hidden are ignored here.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }
        public MSAGradingPageModel()
        {
            GradeCommand = new Command(GradeData);
        }

        /// <summary>
        /// Loading sequence: show the loading screen, run base Init, then load configs and set the
        /// lot button. A config failure leaves Configs holding only the keys loaded before the
        /// failing one, skips SetLotButton, and is shown in MessageError.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
                await SetConfigAsync();
                SetLotButton();
            }
            catch (Exception ex)
            {
                MessageError = ex.Message;
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion
    }
}
