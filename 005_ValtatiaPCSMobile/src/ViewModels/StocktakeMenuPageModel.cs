/*
 * Drives the stocktake start menu. Init loads the location list, operator name, single-product
 * flag and, for CyreBex, the commit password from the local database. ViewIsAppearing refreshes
 * the pending-upload count every time the page shows. StartCounting looks up an existing stocktake
 * for the selected location, then reuses it, creates and inserts a new one, or refuses with a
 * warning, and pushes StocktakePageModel with the result. StocktakeCommit checks a typed password
 * against the stored value before calling DBSQLStocktake.CommitStocktake, so it depends on Init
 * having already loaded that value.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using FreshMvvm;
using System;
using System.Collections.Generic;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Menu for starting a count at a location, opening pending uploads and, for CyreBex,
    /// committing counts to the SQL Server database.
    /// </summary>
    public class StocktakeMenuPageModel : BasePageModel
    {
        /// <summary>
        /// Chosen count mode; its setter also switches PopupTitle.
        /// </summary>
        bool m_blnSingleStocktake;
        String m_strOperatorName;
        List<StocktakeLocation> m_lstStocktakeLocation;
        /// <summary>
        /// Location picked in the popup; StartCounting requires it and clears it after navigating.
        /// </summary>
        StocktakeLocation m_selectedLocation;

        /// <summary>
        /// Controls the location popup; StartCounting closes it before working and reopens it when
        /// an existing count blocks a new one.
        /// </summary>
        bool m_blnIsPopupLocation;

        /// <summary>
        /// Stays empty unless the CyreBex config value is found, and an empty or blank password
        /// rejects every commit attempt.
        /// </summary>
        String m_strStocktakeCommitPassword = String.Empty;
        /// <summary>
        /// Pending count as text; it holds an empty string rather than "0" when nothing is pending.
        /// </summary>
        String m_strTotalPendingUpload = "";
        String m_strPopupTitle = "Stocktake Info";
        bool m_blnIsSingleProductStocktake = true;

        public String PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;

                RaisePropertyChanged("PopupTitle");
            }
        }

        public bool SingleStocktake
        {
            get { return m_blnSingleStocktake; }
            set
            {
                m_blnSingleStocktake = value;
                // Example: setting true gives the title "Single Stocktake Info", and false
                // restores "Stocktake Info". PopupTitle raises its own change notice before
                // SingleStocktake does.
                if (m_blnSingleStocktake)
                {
                    PopupTitle = "Single Stocktake Info";
                }
                else
                {
                    PopupTitle = "Stocktake Info";
                }
                RaisePropertyChanged("SingleStocktake");
            }
        }

        public String OperatorName
        {
            get { return m_strOperatorName; }
            set
            {
                m_strOperatorName = value;

                RaisePropertyChanged("OperatorName");
            }
        }

        public List<StocktakeLocation> StocktakeLocations
        {
            get { return m_lstStocktakeLocation; }
            set
            {
                m_lstStocktakeLocation = value;

                RaisePropertyChanged("StocktakeLocations");
            }
        }

        public StocktakeLocation SelectedLocation
        {
            get { return m_selectedLocation; }
            set
            {
                m_selectedLocation = value;

                RaisePropertyChanged("SelectedLocation");
            }
        }

        public bool IsPopupLocation
        {
            get { return m_blnIsPopupLocation; }
            set
            {
                m_blnIsPopupLocation = value;

                RaisePropertyChanged("IsPopupLocation");
            }
        }

        public String TotalPendingUpload
        {
            get { return m_strTotalPendingUpload; }
            set
            {
                m_strTotalPendingUpload = value;

                RaisePropertyChanged("TotalPendingUpload");
            }
        }

        public bool IsSingleProductStocktake
        {
            get { return m_blnIsSingleProductStocktake; }
            set
            {
                m_blnIsSingleProductStocktake = value;

                RaisePropertyChanged("IsSingleProductStocktake");
            }
        }

        /// <summary>
        /// Built once in the constructor, unlike PendingUploadCommand, which creates a new Command
        /// on every get.
        /// </summary>
        public global::Xamarin.Forms.Command StartCountingCommand { get; }

        public global::Xamarin.Forms.Command PendingUploadCommand
        {
            get
            {
                return
                    new global::Xamarin.Forms.Command(
                        async () =>
                        {
                            try
                            {
                                // true is passed as the init data of StocktakeHistoryPageModel.
                                await CoreMethods.PushPageModel<StocktakeHistoryPageModel>(true);
                            }
                            catch (Exception exc)
                            {
                                await ManageExceptions(exc, "An error has occured opening pending uploads!", true);
                            }
                            finally
                            {
                                ScreenFinished();
                            }
                        });
            }
        }

        /// <summary>
        /// CanExecute state for StocktakeCommitCommand; it is false for the whole commit so that a
        /// second tap cannot start another run.
        /// </summary>
        bool m_blnStocktakeCommitCommandCanExecute = true;
        /// <summary>
        /// Only assigned when IsCyreBex is true; otherwise it stays null, and StocktakeCommit would
        /// fail on ChangeCanExecute if it ran.
        /// </summary>
        public global::Xamarin.Forms.Command StocktakeCommitCommand { get; }
        /// <summary>
        /// async void with its own catch, because nothing awaits it and an escaping exception would
        /// go unobserved.
        /// </summary>
        async void StocktakeCommit()
        {
            await ScreenLoading("Loading...");

            // Disabled before the password prompt, so taps made while the dialog or the database
            // call is pending are refused.
            this.m_blnStocktakeCommitCommandCanExecute = false;
            StocktakeCommitCommand.ChangeCanExecute();

            try
            {
                String strInput = await Input("Stocktake Commit Password", "Please enter the stocktake commit password...", "", null, "Ok", "Cancel", "");
                // A cancelled or empty entry fails HasValue, and the method ends quietly with no
                // message shown.
                if (strInput.HasValue())
                {
                    // The stored password must be non-blank, and the entry must match it exactly
                    // with the case-sensitive ordinal comparison of ==. For example, "abc" does
                    // not match "ABC".
                    if (!String.IsNullOrWhiteSpace(m_strStocktakeCommitPassword) && strInput == m_strStocktakeCommitPassword)
                    {
                        // Synchronous SQL Server call that passes the current operator code and
                        // time. A returned number above 0 reports success; 0 or less reports that
                        // no records were found.
                        int intCommited = DBSQLStocktake.CommitStocktake(MyDeclaration.SQLConnectionString, AppSettings.Instance.Operator.OperatorCode, DateTime.Now);
                        if (intCommited > 0)
                        {
                            await Alert("Stocktake Commit", "Stocktake Commited!", "Ok");
                        }
                        else
                        {
                            await Error("Stocktake Commit", "No Stocktake records found to commit!", "Ok");
                        }
                    }
                    else
                    {
                        await Error("Stocktake Commit", "Password is invalid!", "Ok");
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured commiting stocktake!", true);
            }
            finally
            {
                // Re-enabled in finally so the command works again after success, cancel, a wrong
                // password or an exception.
                this.m_blnStocktakeCommitCommandCanExecute = true;
                StocktakeCommitCommand.ChangeCanExecute();

                ScreenFinished();
            }
        }

        public StocktakeMenuPageModel()
        {
            StartCountingCommand = new global::Xamarin.Forms.Command(StartCounting);

            // Commit exists only for CyreBex; the view has to cope with a null command otherwise.
            if (IsCyreBex)
            {
                StocktakeCommitCommand = new global::Xamarin.Forms.Command(StocktakeCommit, () => m_blnStocktakeCommitCommandCanExecute);
            }
        }

        /// <summary>
        /// async void override, so load errors are caught here and routed to ManageExceptions.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                // GetStocktakeLocations is called without await, unlike the other database queries
                // in this class.
                StocktakeLocations = App.Database.GetStocktakeLocations();
                OperatorName = AppSettings.Instance.Operator.OperatorName;
                IsSingleProductStocktake = AppSettings.Instance.IsSingleProductStocktake;
                if (IsCyreBex)
                {
                    // The password is read once per Init, so a changed config value applies only
                    // when the page model is initialised again.
                    Config objConfig = App.Database.GetConfig("CyreBexStocktakeCommitPassword");
                    if (objConfig != null)
                    {
                        m_strStocktakeCommitPassword = objConfig.ConfigValue;
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured loading initial data!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            base.ViewIsAppearing(sender, e);

            try
            {
                // Runs on every appearance so the count reflects uploads or deletions made on
                // other pages. For example, 3 pending shows "3", while 0 shows an empty string.
                var intResult = await App.Database.GetTotalStocktakes();
                if (intResult > 0)
                    TotalPendingUpload = intResult.ToString();
                else
                    TotalPendingUpload = "";
            }
            catch (Exception exc)
            {
                // Unlike the other handlers here, failures show the raw exception message instead
                // of going through ManageExceptions.
                await Error("Error", exc.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }
        }



        /// <summary>
        /// async void command handler; its catch and finally keep the loading state and errors
        /// handled even on the early return.
        /// </summary>
        async void StartCounting()
        {
            try
            {
                if (this.SelectedLocation != null)
                {
                    // The popup is closed first and reopened only on the blocking path below.
                    IsPopupLocation = false;

                    await ScreenLoading("Please wait...");

                    Stocktake objStocktakeExisting = null;
                    Stocktake objStocktake = new Stocktake();
                    // With the full-list setting on, the lookup is bounded by
                    // DateTime.Now.DayMin() and DayMax(), so only a stocktake inside that range
                    // counts as existing. With it off, any stocktake the database returns for the
                    // location counts.
                    if (AppSettings.Instance.ShowFullStocktakeList)
                    {
                        objStocktakeExisting = await App.Database.GetStocktakeByLocationID(SelectedLocation.StockTakeLocationID, DateTime.Now.DayMin(), DateTime.Now.DayMax());
                    }
                    else
                    {
                        objStocktakeExisting = await App.Database.GetStocktakeByLocationID(SelectedLocation.StockTakeLocationID);
                    }

                    // Single mode resumes an existing count for the location instead of refusing
                    // it, and creates one only when none is found.
                    if (this.SingleStocktake)
                    {
                        if (objStocktakeExisting != null)
                        {
                            objStocktake = objStocktakeExisting;
                        }
                        else
                        {
                            objStocktake.ID = Guid.NewGuid();
                            objStocktake.StocktakeLocationID = SelectedLocation.StockTakeLocationID;
                            objStocktake.StockTakeLocationDescription = SelectedLocation.StockTakeLocationDescription;
                            objStocktake.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
                            objStocktake.DateEntered = DateTime.Now;
                            objStocktake.SingleStocktake = this.SingleStocktake;

                            await App.Database.InsertStocktake(objStocktake);
                        }
                    }
                    else
                    {
                        // Non-single mode refuses to start while another count exists; the warning
                        // text follows the same full-list setting used for the lookup.
                        if (objStocktakeExisting != null)
                        {
                            if (AppSettings.Instance.ShowFullStocktakeList)
                            {
                                await Alert("Warning", "There is an uploaded or pending stocktake for this location and date!\r\n\r\nYou must upload, delete or continue it!\r\nPlease go to 'Pending Upload' menu and review it.", "OK");
                            }
                            else
                            {
                                await Alert("Warning", "There is a pending upload stocktake for this location!\r\n\r\nYou must upload, delete or continue it!\r\nPlease go to 'Pending Upload' menu and review it.", "OK");
                            }
                            IsPopupLocation = true;
                            // Returning here skips navigation and keeps SelectedLocation; the
                            // finally block still ends the loading state.
                            return;
                        }

                        //Create stocktake entry
                        objStocktake.ID = Guid.NewGuid();
                        // These are the same fields the single-mode branch fills, so both paths
                        // insert records of identical shape.
                        objStocktake.StocktakeLocationID = SelectedLocation.StockTakeLocationID;
                        objStocktake.StockTakeLocationDescription = SelectedLocation.StockTakeLocationDescription;
                        objStocktake.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
                        objStocktake.DateEntered = DateTime.Now;
                        objStocktake.SingleStocktake = this.SingleStocktake;

                        await App.Database.InsertStocktake(objStocktake);
                    }

                    // A reused and a fresh stocktake are both handed to StocktakePageModel with
                    // the same arguments the history page uses.
                    await CoreMethods.PushPageModel<StocktakePageModel>(objStocktake, false, true);
                    // Cleared only after navigation succeeds, so the next count needs a new
                    // location choice; if the push throws, the selection remains.
                    this.SelectedLocation = null;
                }
                else
                {
                    await Error("Error", "Please select location!", "OK");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured creating new stocktake!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
    }
}
