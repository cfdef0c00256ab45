/*
 * Backs a page that lists batches for a date, lets the user pick one and adds new batches. Init
 * reads the navigation data to choose the pick mode, sets the date to now and loads the list.
 * GetBatchListAsync fills BatchList from the SQL Server query for a date. AddNewBatch inserts a
 * batch from BatchNo, BatchDate and BatchDescription, then reloads the list for that date and
 * closes the popup. Each async step shows a loading screen, sends exceptions to ManageExceptions
 * and ends the loading state in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Syncfusion.XForms.Buttons;
using Valtatia.PCS.Mobile.Databases.Models;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.XForms.PopupLayout;
using Valtatia.PCS.Mobile.Databases.SQLite;
using Valtatia.PCS.Mobile.Exceptions;

namespace Valtatia.PCS.Mobile.ViewModels
{
	public class SelectBatchPageModel : BasePageModel
	{
		private string m_strBatchNo = "";
		private string m_strBatchDescription = "";
		private bool m_blnIsPopup = false;
		/// <summary>
		/// Set only in Init: true when the navigation data is the string "RETURN", so SelectBatch
		/// pops back to the caller with the batch instead of pushing the receive page.
		/// </summary>
		private bool m_blnReturnBatch = false;
		private Entry m_objSelectedEntry = null;
		private DateTime m_dteBatchDate = DateTime.MinValue;
		private Batch m_objSelectedBatch;

		private ObservableRangeCollection<Batch> m_lstBatchList = new ObservableRangeCollection<Batch>();

		public bool IsPopup
		{
			set
			{
				m_blnIsPopup = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_blnIsPopup;
			}
		}

		public Entry SelectedEntry
		{
			set
			{
				m_objSelectedEntry = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_objSelectedEntry;
			}
		}

		public string BatchNo
		{
			set
			{
				m_strBatchNo = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_strBatchNo;
			}
		}

		public string BatchDescription
		{
			set
			{
				m_strBatchDescription = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_strBatchDescription;
			}
		}

		public DateTime BatchDate
		{
			set
			{
				m_dteBatchDate = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_dteBatchDate;
			}
		}

		public Batch SelectedBatch
		{
			set
			{
				m_objSelectedBatch = value;
				RaisePropertyChanged();
			}
			get
			{
				return m_objSelectedBatch;
			}
		}

		public ObservableRangeCollection<Batch> BatchList
		{
			set
			{
				m_lstBatchList = value;
				RaisePropertyChanged();
			}

			get
			{
				return m_lstBatchList;
			}
		}

		public async Task GetBatchListAsync(DateTime dteBatchDate)
        {
			await ScreenLoading("Loading...");

			try
			{
				List<Batch> lstBatches = await DBSQLBatch.GetBatchByDateAsync(MyDeclaration.SQLConnectionString, dteBatchDate);

				// Assigns a new collection instead of filling the old one, so the setter raises
				// PropertyChanged and bound views pick up the new list.
				BatchList = new ObservableRangeCollection<Batch>(lstBatches);
			}
			catch (Exception exc)
			{
				await ManageExceptions(exc, "An error has occured!");
			}
			finally
			{
				ScreenFinished();
			}
		}

		public void SelectBatch(Batch objSelectedBatch)
		{
            // A null selection is ignored and no navigation happens.
            if (objSelectedBatch != null)
            {
				if (m_blnReturnBatch)
				{
					this.CoreMethods.PopPageModel(objSelectedBatch);
				}
				else
				{
					this.CoreMethods.PushPageModel<CarcassReceivePageModel>(objSelectedBatch);
				}
			}
		}

		public async void AddNewBatch()
		{
			await ScreenLoading("Please Wait...");

			try
			{
				long lngBatchNo = Converters.ConvertToLong(this.BatchNo);

				// Only negative results are rejected here, so a converted value of 0 still goes on
				// to the insert.
				if (lngBatchNo < 0)
				{
					throw new AlertException("Batch Number is invalid!");
				}

				long lngBatchID = DBSQLBatch.Insert(MyDeclaration.SQLConnectionString, lngBatchNo, this.BatchDate, 
													this.BatchDescription, "", false, 0, 0, 0, false, 0, null, null, null, null, null);
				// If Insert returns 0 or less, there is no alert and no reload, and the popup
				// stays open.
				if (lngBatchID > 0)
				{
					await Alert("Add Batch", "New Batch Added (" + lngBatchID.ToString() + ")!");

					await GetBatchListAsync(this.BatchDate);

					this.IsPopup = false;
				}
			}
			catch (Exception exc)
			{
				await ManageExceptions(exc, "An error has occured!");
			}
			finally
			{
				ScreenFinished();

				// Runs in finally, so the number and description are cleared on success and on
				// failure alike, while BatchDate keeps its value.
				this.ResetInputs();
			}
		}

		private void ResetInputs()
		{
			this.BatchNo = "";
			this.BatchDescription = "";
		}

        public override async void Init(object initData)
        {
            base.Init(initData);

			try
			{
				// Any initData that is not the string "RETURN", including null or a non-string,
				// leaves the page in push mode.
				if (initData is string strData)
				{
					if (strData == "RETURN")
					{
						m_blnReturnBatch = true;
					}
					else
					{
						m_blnReturnBatch = false;
					}
				}
				else
				{
					m_blnReturnBatch = false;
				}

				this.BatchDate = DateTime.Now;

				// The field was just set through BatchDate, so this loads today's batches.
				await GetBatchListAsync(this.m_dteBatchDate);
			}
			catch (Exception exc)
			{
				await ManageExceptions(exc, "An error has occured!");
			}
            finally
            {
				ScreenFinished();
            }
        }
	}
}
