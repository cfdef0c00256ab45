/*
 * Carcass tags from the hardware scanner and from the search command both go through
 * ProcessBarcode. ProcessBarcode parses the tag, reuses or inserts a KillSkinning row, queues its
 * label and pushes the row's id onto a stack. RemoveLastScan pops that stack and deletes the row,
 * and TotalScanned always shows the stack's count. Init must load the species list, and the user
 * must pick a run number and a species, before any tag is accepted. The busy flag, set and cleared
 * by the scan handler and the view lifecycle, decides whether hardware scans are handled.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.Models;

namespace Valtatia.PCS.Mobile.Views.Carcass
{
    /// <summary>
    /// Page model for the carcass tag re-print screen: each scanned (or searched) carcass tag is
    /// recorded in KillSkinning with the chosen run number and species, and a "Carcass Tag" label
    /// job for that record goes to the device's label printer. Remove Last Scan takes the last
    /// record back.
    /// </summary>
    public class ReprintCarcassTagPageModel : BasePageModel, IBarcodeListener
    {
        #region === private data members ===

        /// <summary>The label type of the print job (MobileLabelTypes.LabelName).</summary>
        public const string CarcassTagLabel = "Carcass Tag";

        /// <summary>
        /// While true, hardware scans are ignored: it is set while a scan is being processed and
        /// while the view is hidden. The search command does not check it.
        /// </summary>
        private bool m_blnScannerBusy;
        private List<RunNumber> m_lstRunNoList;
        private RunNumber m_rnSelectedRunNumber;
        private List<Specie> m_lstSpeciesList;
        private Specie m_spSelectedSpecies;
        private string m_strTotalScanned;
        /// <summary>
        /// Holds the KillSkinningID of each tag whose label was queued in this page's session, so
        /// the last in is the first one Remove Last Scan deletes.
        /// </summary>
        private readonly Stack<Guid> m_stkScanned = new Stack<Guid>();

        #endregion

        #region === constructor ===

        public ReprintCarcassTagPageModel()
        {
            // The run numbers of a kill day.
            m_lstRunNoList = Enumerable.Range(1, 10).Select(i => new RunNumber { RunNo = i.ToString() }).ToList();
            // Stays empty until Init loads the species from the database, so no species can be
            // picked before then.
            m_lstSpeciesList = new List<Specie>();
            SearchCarcassTagCommand = new Command<string>(SearchCarcassTag);
            RemoveLastScanCommand = new Command(RemoveLastScan);
            // Shows "Total Scanned: 0" from the start.
            SetTotalScanned();
        }

        #endregion

        #region === IBarcodeListener Implementation ===

        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // A scan that arrives while a previous one is still awaited is dropped, not queued.
            if (m_blnScannerBusy == false)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode);
                }
                finally
                {
                    // The flag is cleared in finally so a failed scan never leaves the scanner
                    // blocked.
                    m_blnScannerBusy = false;
                }
            }
        }

        #endregion

        #region === public properties ===

        public List<RunNumber> RunNoList
        {
            get => m_lstRunNoList;
            set
            {
                m_lstRunNoList = value;
                RaisePropertyChanged();
            }
        }

        public RunNumber SelectedRunNumber
        {
            get => m_rnSelectedRunNumber;
            set
            {
                m_rnSelectedRunNumber = value;
                RaisePropertyChanged();
            }
        }

        public List<Specie> SpeciesList
        {
            get => m_lstSpeciesList;
            set
            {
                m_lstSpeciesList = value;
                RaisePropertyChanged();
            }
        }

        public Specie SelectedSpecies
        {
            get => m_spSelectedSpecies;
            set
            {
                m_spSelectedSpecies = value;
                RaisePropertyChanged();
            }
        }

        public string TotalScanned
        {
            get => m_strTotalScanned;
            set
            {
                m_strTotalScanned = value;
                RaisePropertyChanged();
            }
        }

        #endregion

        #region === commands ===

        public Command<string> SearchCarcassTagCommand { get; }

        public Command RemoveLastScanCommand { get; }

        public async void SearchCarcassTag(string strText)
        {
            // A null search text is passed to the parser as an empty string instead of null.
            await ProcessBarcode(strText ?? "");
        }

        private async void RemoveLastScan()
        {
            await ScreenLoading("Loading...");
            try
            {
                // With nothing recorded, the alert is shown through ManageExceptions and the
                // database is not touched.
                if (m_stkScanned.Count == 0)
                    throw new Exceptions.AlertException("No carcass tag scanned!");

                using (SqlConnection conMSSQL = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await conMSSQL.OpenAsync();
                    // Deletes the most recently pushed record, which is the latest tag still on
                    // the stack.
                    DBSQLKillSkinning.RemoveKillSkinning(conMSSQL, m_stkScanned.Pop());
                    conMSSQL.Close();
                }
                // Runs only after a successful removal, so the count follows the stack.
                SetTotalScanned();
            }
            catch (Exception p_ex)
            {
                await ManageExceptions(p_ex, "Unable to remove the last scan!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion

        #region === methods ===

        public override void Init(object initData)
        {
            base.Init(initData);
            SpeciesList = DBSQLSpecie.GetSpecies(MyDeclaration.SQLConnectionString);
        }

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Re-enables hardware scans each time the page is shown.
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Blocks hardware scans while another page covers this one.
            m_blnScannerBusy = true;
        }

        private void SetTotalScanned()
        {
            // For example, after three successful scans this reads "Total Scanned: 3".
            TotalScanned = "Total Scanned: " + m_stkScanned.Count;
        }

        /// <summary>
        /// Records the tag (a tag scanned again today gets its time renewed) and queues its label.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode)
        {
            await ScreenLoading("Please wait");
            try
            {
                ObroTroCarcassParser cBarcodeParser = new ObroTroCarcassParser(strBarcode);
                // The checks run in this order (tag, run number, species), so only the first
                // failure is reported.
                if (!cBarcodeParser.BarcodeValid)
                    throw new Exceptions.AlertException("Carcass tag (" + strBarcode + ") is not valid!");
                if (SelectedRunNumber == null)
                    throw new Exceptions.AlertException("Run No not selected!");
                if (SelectedSpecies == null)
                    throw new Exceptions.AlertException("Species not selected!");

                using (SqlConnection conMSSQL = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await conMSSQL.OpenAsync();
                    try
                    {
                        KillSkinning ksKill = DBSQLKillSkinning.GetKillSkinning(conMSSQL, cBarcodeParser.FullBarcode);
                        // The existing row is reused only when the lookup finds it and the check
                        // for the UCID at the current time passes. Otherwise a new row is inserted
                        // with the selected run number and species.
                        if (ksKill != null && DBSQLKillSkinning.CheckKillSkinning(conMSSQL, cBarcodeParser.UCID, DateTime.Now))
                            DBSQLKillSkinning.UpdateDate(conMSSQL, ksKill.KillSkinningID);
                        else
                            ksKill = DBSQLKillSkinning.Insert(conMSSQL, cBarcodeParser.FullBarcode, cBarcodeParser.ChillerBoxCode, cBarcodeParser.ShooterID, SelectedRunNumber.RunNo, cBarcodeParser.UCID, SelectedSpecies.fldSpecieDescription);

                        // A result below 1 means no label type with this name was found. The row
                        // stays in the database but is never pushed, so Remove Last Scan cannot
                        // remove it.
                        if (await DBSQLMobileLabelPrinter.PrintLabel(conMSSQL, ksKill.KillSkinningID.ToString(), CarcassTagLabel) < 1)
                            throw new Exceptions.AlertException("Label type (" + CarcassTagLabel + ") not found!");

                        // The id is pushed only after the label job was queued, and only then is
                        // success signalled.
                        m_stkScanned.Push(ksKill.KillSkinningID);
                        SetTotalScanned();
                        EmitSuccess();
                    }
                    finally
                    {
                        // The inner finally closes the connection even when the insert or the
                        // print fails.
                        conMSSQL.Close();
                    }
                }
            }
            catch (Exception p_ex)
            {
                // Every failure, including the AlertExceptions above, is shown through
                // ManageExceptions, and then the loading screen is closed.
                await ManageExceptions(p_ex, "An error has occured procesing the barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        #endregion
    }

    /// <summary>A run number of the picker (shown by RunNo).</summary>
    public class RunNumber
    {
        /// <summary>
        /// Holds "1" to "10", as built in the constructor, and is passed as the run number on
        /// insert.
        /// </summary>
        public string RunNo { get; set; }
    }
}
