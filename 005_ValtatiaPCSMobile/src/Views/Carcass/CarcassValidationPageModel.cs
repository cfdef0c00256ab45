/*
 * Validates a carcass tag that is either scanned or typed in. The text is parsed into shooter,
 * chiller box, sex and serial fields. The shooter and chiller box are looked up in SQL Server over
 * a single connection. The results fill the bindable properties along with a VALID or INVALID
 * verdict and a green or red colour. Scans arrive through BarcodeScanned and typed text through
 * SearchCarcassTagCommand, and both paths end in ProcessBarcode, which also signals the outcome
 * with EmitSuccess or EmitFailure.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.Models;

namespace Valtatia.PCS.Mobile.Views.Carcass
{
    public class CarcassValidationPageModel : BasePageModel, IBarcodeListener
    {
        #region === private data members ===

        /// <summary>
        /// Guards only the scanner path; the typed search neither checks nor sets it, so a manual
        /// search can run while a scan is being processed.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Collects failure reasons, each ending in "/", and is cleared at the start of every
        /// ProcessBarcode; when both lookups fail it becomes "Shooter name not found/Chiller name
        /// not found/".
        /// </summary>
        private string m_strError;
        private string m_strShooterName;
        /// <summary>
        /// Holds the chiller from the latest lookup; null is treated as not found.
        /// </summary>
        private Chiller m_cChiller;

        private string m_strShooterCode;
        private string m_strChillerCode;
        private string m_strSerial;
        private string m_strSex;
        /// <summary>
        /// Never reset before a lookup, but every branch of ProcessBarcode that reaches the verdict
        /// assigns it first.
        /// </summary>
        private bool m_blnIsValid;
        private string m_strValid;
        private Color m_cValidColour;

        #endregion

        #region === constructor ===

        public CarcassValidationPageModel()
        {
            m_strError = string.Empty;
            m_strShooterName = string.Empty;
            m_strShooterCode = string.Empty;
            m_strChillerCode = string.Empty;
            m_strSerial = string.Empty;
            m_strSex = string.Empty;
            m_strValid = "";
            m_cValidColour = Color.Transparent;
            SearchCarcassTagCommand = new Command<string>(SearchCarcassTag);
        }

        #endregion

        #region === IBarcodeListener Implementation ===

        /// <summary>
        /// A scan that arrives while the flag is set is dropped, not queued. The finally clears the
        /// flag even if ProcessBarcode throws, so later scans are still accepted.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (m_blnScannerBusy == false)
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

        #endregion

        #region === public properties ===

        public string ShooterCode
        {
            get => m_strShooterCode;
            set
            {
                m_strShooterCode = value;
                RaisePropertyChanged();
            }
        }

        public string ChillerCode
        {
            get => m_strChillerCode;
            set
            {
                m_strChillerCode = value;
                RaisePropertyChanged();
            }
        }

        public string Serial
        {
            get => m_strSerial;
            set
            {
                m_strSerial = value;
                RaisePropertyChanged();
            }
        }

        public string Sex
        {
            get => m_strSex;
            set
            {
                m_strSex = value;
                RaisePropertyChanged();
            }
        }

        public bool IsValid
        {
            get => m_blnIsValid;
            set
            {
                m_blnIsValid = value;
                RaisePropertyChanged();
            }
        }

        public string Valid
        {
            get => m_strValid;
            set
            {
                m_strValid = value;
                RaisePropertyChanged();
            }
        }

        public Color ValidColour
        {
            get => m_cValidColour;
            set
            {
                m_cValidColour = value;
                RaisePropertyChanged();
            }
        }

        #endregion

        #region === commands ===

        public Command<string> SearchCarcassTagCommand { get; }

        /// <summary>
        /// Passes an empty symbology name, which ProcessBarcode accepts but never reads.
        /// </summary>
        public async void SearchCarcassTag(string strText)
        {
            await ScreenLoading("Loading...");

            try
            {
                await ProcessBarcode(strText, "");
            }
            catch (Exception p_ex)
            {
                await ManageExceptions(p_ex, "Unable to search carcass tag!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion

        #region === methods ===

        /// <summary>
        /// Clears the error text, opens a connection and parses the barcode. On a parse it looks up
        /// the shooter name and chiller, then fills the display properties and sets the verdict.
        /// Any exception from opening or querying goes to ManageExceptions, and the verdict
        /// properties keep their earlier values.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Please wait");

            try
            {
                m_strError = string.Empty;

                using (SqlConnection conMSSQL = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await conMSSQL.OpenAsync();

                    try
                    {
                        ObroTroCarcassParser cBarcodeParser = new ObroTroCarcassParser(strBarcode);

                        if (cBarcodeParser.BarcodeValid == true)
                        {
                            // Both IDs are trimmed before lookup, so padded fields from the
                            // barcode still match.
                            m_strShooterName = await DBSQLSupplier.GetShooterName(conMSSQL, cBarcodeParser.ShooterID.Trim());
                            m_cChiller = await DBSQLChiller.GetChiller(conMSSQL, cBarcodeParser.ChillerBoxCode.Trim());

                            // Valid only when both lookups succeed; each failed lookup appends its
                            // own reason, so both can be reported at once.
                            if (!string.IsNullOrEmpty(m_strShooterName) && m_cChiller != null)
                                IsValid = true;
                            else
                            {
                                if (string.IsNullOrEmpty(m_strShooterName))
                                {
                                    IsValid = false;
                                    m_strError += "Shooter name not found/";
                                }

                                if (m_cChiller == null)
                                {
                                    IsValid = false;
                                    m_strError += "Chiller name not found/";
                                }
                            }

                            // Built even when the name is empty, giving for example "1234 / " so
                            // the raw ID is still shown.
                            ShooterCode = cBarcodeParser.ShooterID.Trim() + " / " + m_strShooterName;
                            // With a chiller found the text has three parts, code / ref ID /
                            // description; otherwise it falls back to the trimmed box code from
                            // the barcode.
                            if (m_cChiller != null)
                                ChillerCode = m_cChiller.ChillerCode + " / " + m_cChiller.ChillerRefID.ToString() + " / " + m_cChiller.ChillerDescription;
                            else
                                ChillerCode = cBarcodeParser.ChillerBoxCode.Trim();

                            Sex = cBarcodeParser.Sex.Trim();
                            Serial = cBarcodeParser.SerialID.ToString().Trim();
                        }
                        else
                        {
                            // ShooterCode, ChillerCode, Sex and Serial are not touched here, so
                            // they keep showing the previous tag's values.
                            IsValid = false;
                            m_strError += "Barcode Length Invalid/";
                        }

                        if (IsValid == true)
                        {
                            Valid = "VALID";
                            ValidColour = Color.Green;
                            EmitSuccess();
                        }
                        else
                        {
                            // Appends the accumulated reasons, for example "INVALID (Barcode
                            // Length Invalid/)".
                            Valid = "INVALID (" + m_strError + ")";
                            ValidColour = Color.Red;
                            EmitFailure();
                        }
                    }
                    finally
                    {
                        conMSSQL.Close();
                    }
                }
            }
            catch (Exception p_ex)
            {
                await ManageExceptions(p_ex, "An error has occured procesing the barcode!", true);
            }
            finally
            {
                // Runs on success, on an invalid tag and after an exception, ending the "Please
                // wait" state started above.
                ScreenFinished();
            }
        }
        #endregion
    }
}
