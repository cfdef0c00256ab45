/*
 * Lists stocktakes from the local database and lets the user open one or soft-delete one.
 * ViewIsAppearing rebuilds StocktakeList on every appearance from
 * App.Database.GetStocktakes(false), so changes made on other pages show up on return. Opening a
 * row pushes StocktakePageModel with the chosen Stocktake. When that page hands a Stocktake back
 * and the full-list setting is off, ReverseInit drops it from the list. Deleting flags the record,
 * saves it, then removes it from the collection.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using FreshMvvm;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class StocktakeHistoryPageModel : BasePageModel
    {
        /// <summary>
        /// Backing store for StocktakeList; ViewIsAppearing replaces it with a fresh collection
        /// instead of clearing it.
        /// </summary>
        private ObservableRangeCollection<Databases.Models.Stocktake> m_lstStocktake;
        /// <summary>
        /// Position in StocktakeList of the row that DeleteStocktakeCommand acts on.
        /// </summary>
        private int m_intItemIndex;
        private bool m_blnIsShowFullStocktakeList;

        public global::Xamarin.Forms.Command<Databases.Models.Stocktake> SelectedStocktakeCommand
        {
            get
            {
                // A new Command is built on each get, so every read of the property yields a
                // different instance.
                return new global::Xamarin.Forms.Command<Databases.Models.Stocktake>(
                async (objStocktake) =>
                {
                    try
                    {
                        await ScreenLoading("Please wait...");

                        // The selected Stocktake becomes the init data of StocktakePageModel, and
                        // ReverseInit below handles a Stocktake that comes back from it.
                        await CoreMethods.PushPageModel<StocktakePageModel>(objStocktake, false, true);
                    }
                    catch (Exception exc)
                    {
                        await ManageExceptions(exc, "An error has occured selecting stocktake!", true);
                    }
                    finally
                    {
                        // Runs on success and on failure, ending the loading state started above.
                        ScreenFinished();
                    }
                });
            }
        }

        public global::Xamarin.Forms.Command<object> DeleteStocktakeCommand
        {
            get
            {
                return new global::Xamarin.Forms.Command<object>(
                async (obj) =>
                {
                    try
                    {
                        // Nothing changes unless the user taps Yes; No leaves both the list and
                        // the database untouched.
                        bool blnConfirmed = await Alert("Confirmation", "Are you sure you want to delete it?", "Yes", "No");
                        if (blnConfirmed)
                        {
                            await ScreenLoading("Please Wait ...");

                            // The row is taken from ItemIndex, not from the command parameter, so
                            // ItemIndex must point at the intended row; an index outside the list
                            // throws and lands in the catch below.
                            var item = this.StocktakeList[ItemIndex];

                            // Soft delete: the record is flagged with IsDeleted and a DateDeleted
                            // timestamp and updated, not removed from the database.
                            item.IsDeleted = true;
                            item.DateDeleted = DateTime.Now;

                            await App.Database.UpdateStocktake(item);

                            // Removal follows the update, so if UpdateStocktake throws, the row
                            // stays visible.
                            this.StocktakeList.Remove(item);
                        }
                    }
                    catch (Exception exc)
                    {
                        await ManageExceptions(exc, "An error has occured deleting stocktake!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        public ObservableRangeCollection<Databases.Models.Stocktake> StocktakeList
        {
            get { return m_lstStocktake; }
            set
            {
                this.m_lstStocktake = value;

                RaisePropertyChanged("StocktakeList");
            }
        }

        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        public bool IsShowFullStocktakeList
        {
            get
            {
                return m_blnIsShowFullStocktakeList;
            }
            set
            {
                m_blnIsShowFullStocktakeList = AppSettings.Instance.ShowFullStocktakeList;

                RaisePropertyChanged("IsShowFullStocktakeList");
            }
        }

        public StocktakeHistoryPageModel()
        {
            StocktakeList = new ObservableRangeCollection<Databases.Models.Stocktake>();
        }

        public override void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            // Re-reads the setting before it is tested below, so a change made on the child page
            // applies here.
            IsShowFullStocktakeList = AppSettings.Instance.ShowFullStocktakeList;

            // Example: with the flag off and a Stocktake handed back, that item is removed. With
            // the flag on, or with any other returned data, the list is left as is.
            if (returnedData is Stocktake &&
                !IsShowFullStocktakeList)
            {
                var objDelete = returnedData as Stocktake;

                this.StocktakeList.Remove(objDelete);
            }
        }

        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            await ScreenLoading("Loading...");

            base.ViewIsAppearing(sender, e);

            try
            {
                // A new collection each time keeps rows from piling up as duplicates over repeated
                // appearances.
                StocktakeList = new ObservableRangeCollection<Databases.Models.Stocktake>();
                IsShowFullStocktakeList = AppSettings.Instance.ShowFullStocktakeList;
                var lstStocktake = await App.Database.GetStocktakes(false);
                // Rows are added one at a time into the collection that is already bound.
                foreach (var item in lstStocktake)
                {
                    StocktakeList.Add(item);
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
    }
}
