/*
 * Keeps the batch-building screen's state for its bindings and writes batches and their detail
 * lines through the DBSQL helpers, with the connection string from MyDeclaration. Init fills the
 * size, tare and species pickers, and the commands and handlers do the rest. The batch's ID in
 * m_lngBatchID ties the steps together: SelectBatchCommand sets it from a chosen batch,
 * AddBatchDetail finds or inserts the batch when it is still zero, and any edit of BatchNo clears
 * it. LoadBatchDetails then re-reads every line of that ID and writes the line count and total
 * weight into Message.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>The panels of BuildBatchPage's popup (ShowPopup's argument).</summary>
	public enum PopupEnum
	{
		/// <summary>
		/// Used as an int: ShowPopup takes the cast value and compares it against these, so
		/// SelectBatch is 0 and Tare is 1.
		/// </summary>
		SelectBatch,
		Tare
	}

	/// <summary>
	/// Page model of BuildBatchPage: a batch (chosen from the day's batches or made from the batch
	/// number, date, description and species typed) gets one BatchDetails line per Add: size, kill or
	/// serial number and the weight less the tare. Written from the page's bindings and handlers.
	/// </summary>
	public class BuildBatchPageModel : BasePageModel
	{
		#region Variables
		private int m_intTabIndex;
		private bool m_blnIsPopup, m_blnIsPopupSelectBatch, m_blnIsManualTare, m_blnEnterKill;
		private string m_strPopupTitle = string.Empty, m_strBatchNo = string.Empty, m_strBatchDescription = string.Empty;
		private string m_strSerialNo = string.Empty, m_strWeight = string.Empty, m_strManualTare = string.Empty, m_strMessage = string.Empty;
		private DateTime m_dtBatchDate = DateTime.Today;
		private PCSSize m_sSize;
		private TareWeight m_twTare;
		private Specie m_sSpecie, m_sCheckSpecie;
		private List<Batch> m_lstBatchList = new List<Batch>();
		private Batch m_bSelectedBatch;
		/// <summary>
		/// Zero or below means the typed batch number is not yet tied to a stored batch.
		/// AddBatchDetail then looks it up by number and date, or inserts it, before adding a line.
		/// </summary>
		private long m_lngBatchID;
		private ObservableRangeCollection<BatchDetails> m_lstBatchDetailsList = new ObservableRangeCollection<BatchDetails>();
		#endregion

		#region Properties
		public int TabIndex { get { return m_intTabIndex; } set { m_intTabIndex = value; RaisePropertyChanged(nameof(TabIndex)); } }
		public bool IsPopup { get { return m_blnIsPopup; } set { m_blnIsPopup = value; RaisePropertyChanged(nameof(IsPopup)); } }
		public bool IsPopupSelectBatch { get { return m_blnIsPopupSelectBatch; } set { m_blnIsPopupSelectBatch = value; RaisePropertyChanged(nameof(IsPopupSelectBatch)); } }
		public bool IsManualTare { get { return m_blnIsManualTare; } set { m_blnIsManualTare = value; RaisePropertyChanged(nameof(IsManualTare)); } }
		/// <summary>
		/// Computed, so it does not notify by itself; ShowPopup raises the change after it switches
		/// IsManualTare.
		/// </summary>
		public double PopupHeight => IsManualTare ? 200 : 500;
		public string PopupTitle { get { return m_strPopupTitle; } set { m_strPopupTitle = value; RaisePropertyChanged(nameof(PopupTitle)); } }
		public DateTime BatchDate { get { return m_dtBatchDate; } set { m_dtBatchDate = value; RaisePropertyChanged(nameof(BatchDate)); } }
		/// <summary>
		/// SerialNoLabel is derived from this flag, so its change is raised here too, or the label
		/// would keep its old text.
		/// </summary>
		public bool EnterKill { get { return m_blnEnterKill; } set { m_blnEnterKill = value; RaisePropertyChanged(nameof(EnterKill)); RaisePropertyChanged(nameof(SerialNoLabel)); } }
		public string SerialNoLabel => EnterKill ? "Kill No:" : "Serial No:";
		public string SerialNo { get { return m_strSerialNo; } set { m_strSerialNo = value; RaisePropertyChanged(nameof(SerialNo)); } }
		/// <summary>
		/// Any edit of the number, typed or set in code, drops the resolved batch ID. Setting
		/// BatchNo to "" in NewBatchCommand is what starts a fresh batch, and BatchNoColour turns
		/// yellow.
		/// </summary>
		public string BatchNo { get { return m_strBatchNo; } set { m_strBatchNo = value; m_lngBatchID = 0; RaisePropertyChanged(nameof(BatchNo)); RaisePropertyChanged(nameof(BatchNoColour)); } }
		/// <summary>White while the batch number names the batch being built, yellow for a new one.</summary>
		public Color BatchNoColour => m_lngBatchID > 0 ? Color.White : Color.LightYellow;
		public string BatchDescription { get { return m_strBatchDescription; } set { m_strBatchDescription = value; RaisePropertyChanged(nameof(BatchDescription)); } }
		public List<PCSSize> SizeList { get; private set; } = new List<PCSSize>();
		public PCSSize Size { get { return m_sSize; } set { m_sSize = value; RaisePropertyChanged(nameof(Size)); } }
		public List<TareWeight> TareList { get; private set; } = new List<TareWeight>();
		public TareWeight Tare { get { return m_twTare; } set { m_twTare = value; RaisePropertyChanged(nameof(Tare)); } }
		public string ManualTare { get { return m_strManualTare; } set { m_strManualTare = value; RaisePropertyChanged(nameof(ManualTare)); } }
		public string Weight { get { return m_strWeight; } set { m_strWeight = value; RaisePropertyChanged(nameof(Weight)); } }
		public List<Specie> SpeciesList { get; private set; } = new List<Specie>();
		public Specie Specie { get { return m_sSpecie; } set { m_sSpecie = value; RaisePropertyChanged(nameof(Specie)); } }
		/// <summary>The species the batch list of the select popup is filtered by.</summary>
		public Specie CheckSpecie { get { return m_sCheckSpecie; } set { m_sCheckSpecie = value; RaisePropertyChanged(nameof(CheckSpecie)); } }
		public List<Batch> BatchList { get { return m_lstBatchList; } set { m_lstBatchList = value; RaisePropertyChanged(nameof(BatchList)); } }
		public Batch SelectedBatch { get { return m_bSelectedBatch; } set { m_bSelectedBatch = value; RaisePropertyChanged(nameof(SelectedBatch)); } }
		public ObservableRangeCollection<BatchDetails> BatchDetailsList { get { return m_lstBatchDetailsList; } set { m_lstBatchDetailsList = value; RaisePropertyChanged(nameof(BatchDetailsList)); } }
		public BatchDetails SelectedBatchDetail { get; set; }
		/// <summary>The line last swiped, which DeleteCommand removes.</summary>
		public long BatchDetailsID { get; set; }
		public string Message { get { return m_strMessage; } set { m_strMessage = value; RaisePropertyChanged(nameof(Message)); } }

		public Command SelectBatchOpenCommand { get; }
		public Command SelectBatchCommand { get; }
		public Command CloseCommand { get; }
		public Command AddBatchCommand { get; }
		public Command NewBatchCommand { get; }
		public Command DeleteCommand { get; }
		#endregion

		#region Constructor
		public BuildBatchPageModel()
		{
			// The popup is shown before the list is filled, so the batches read match the
			// BatchDate and CheckSpecie at the moment it opens.
			SelectBatchOpenCommand = new Command(() => { ShowPopup((int)PopupEnum.SelectBatch); SetBatchList(); });
			CloseCommand = new Command(() => IsPopup = false);
			SelectBatchCommand = new Command(() =>
			{
				if (SelectedBatch == null)
					return;
				// BatchNo must be set before m_lngBatchID, because the BatchNo setter clears the
				// ID. In the other order the chosen batch would be lost and the next Add would
				// resolve it again.
				BatchNo = SelectedBatch.BatchNo.ToString();
				BatchDescription = SelectedBatch.BatchDescription;
				BatchDate = SelectedBatch.BatchDate;
				m_lngBatchID = SelectedBatch.BatchID;
				// Raised by hand because writing m_lngBatchID directly does not notify the colour
				// binding.
				RaisePropertyChanged(nameof(BatchNoColour));
				IsPopup = false;
				LoadBatchDetails();
			});
			AddBatchCommand = new Command(async () => await AddBatchDetail());
			NewBatchCommand = new Command(() =>
			{
				BatchNo = BatchDescription = SerialNo = Weight = string.Empty;
				BatchDetailsList = new ObservableRangeCollection<BatchDetails>();
				Message = string.Empty;
			});
			DeleteCommand = new Command(async () =>
			{
				// A zero BatchDetailsID, meaning no line has been swiped, skips the question and
				// the delete.
				if (BatchDetailsID > 0 && await YesNoMessage("Delete", "Remove this line from the batch?"))
				{
					DBSQLBatchDetails.Delete(MyDeclaration.SQLConnectionString, BatchDetailsID);
					LoadBatchDetails();
				}
			});
		}

		public override void Init(object initData)
		{
			base.Init(initData);
			try
			{
				// Any failing read is passed to ManageExceptionsNonAsync, and the lists not yet
				// read keep their empty defaults.
				SizeList = DBSQLSize.GetSizes(MyDeclaration.SQLConnectionString);
				TareList = DBSQLTareWeight.GetTareWeight(MyDeclaration.SQLConnectionString, "");
				SpeciesList = DBSQLSpecie.GetSpecies(MyDeclaration.SQLConnectionString);
				RaisePropertyChanged(nameof(SizeList));
				RaisePropertyChanged(nameof(TareList));
				RaisePropertyChanged(nameof(SpeciesList));
			}
			catch (Exception ex)
			{
				ManageExceptionsNonAsync(ex);
			}
		}
		#endregion

		#region Methods
		/// <summary>The batches of the chosen date (and species, when one is chosen).</summary>
		public void SetBatchList()
		{
			BatchList = CheckSpecie == null
				? DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, BatchDate)
				: DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, BatchDate, CheckSpecie.fldSpecieCode.ToString());
		}

		public void ShowPopup(int intPopup)
		{
			// The two flags are set apart, so a value outside the enum leaves both panels hidden
			// while the popup still opens with the "Select Batch" title.
			IsPopupSelectBatch = intPopup == (int)PopupEnum.SelectBatch;
			IsManualTare = intPopup == (int)PopupEnum.Tare;
			PopupTitle = IsManualTare ? "Manual Tare" : "Select Batch";
			RaisePropertyChanged(nameof(PopupHeight));
			IsPopup = true;
		}

		/// <summary>A typed tare stands in the tare list as "Manual".</summary>
		public void SetManualTare()
		{
			// The typed text becomes the tare weight through ConvertToDecimal, and AddBatchDetail
			// subtracts it from the gross weight.
			Tare = new TareWeight { Tare = "Manual", TareDesc = "Manual " + ManualTare, Weight = Converters.ConvertToDecimal(ManualTare) };
		}

		/// <summary>The tare entry "Manual" asks for the weight.</summary>
		public void SetTare()
		{
			// The !IsPopup check keeps the tare popup from opening again while a popup is already
			// showing.
			if (Tare != null && Tare.Tare == "Manual" && !IsPopup)
				ShowPopup((int)PopupEnum.Tare);
		}

		private void LoadBatchDetails()
		{
			// Replaces the whole collection rather than clearing it, so the list binding picks it
			// up through the BatchDetailsList property change. For example, lines of 10.5 and 2 kg
			// give "2 lines, 12.50 kg".
			BatchDetailsList = new ObservableRangeCollection<BatchDetails>(DBSQLBatchDetails.GetBatchDetails(MyDeclaration.SQLConnectionString, m_lngBatchID));
			Message = $"{BatchDetailsList.Count} lines, {BatchDetailsList.Sum(d => d.BatchDetailsWeight):0.00} kg";
		}

		/// <summary>
		/// Adds the line to the batch; the batch is made first when the number typed names none on
		/// the date.
		/// </summary>
		private async Task AddBatchDetail()
		{
			try
			{
				long lngBatchNo = Converters.ConvertToLong(BatchNo);
				// With no tare chosen, the full weight counts as net. For example, Weight "25.4"
				// with a tare of 1.2 gives 24.2; with a tare of 30 it gives -4.6, which the check
				// below turns away.
				decimal decWeight = Converters.ConvertToDecimal(Weight) - (Tare?.Weight ?? 0);
				if (lngBatchNo <= 0 || Size == null || decWeight <= 0)
				{
					await Alert("Enter the batch number, the size and a weight above the tare.");
					return;
				}
				// Resolved only once per batch: later Adds reuse the ID until BatchNo changes or
				// another batch is selected.
				if (m_lngBatchID <= 0)
				{
					m_lngBatchID = DBSQLBatch.GetBatchIDByNoDate(MyDeclaration.SQLConnectionString, lngBatchNo, BatchDate);
					if (m_lngBatchID <= 0)
						m_lngBatchID = DBSQLBatch.InsertBatch(MyDeclaration.SQLConnectionString, new Batch { BatchNo = lngBatchNo, BatchDate = BatchDate, BatchDescription = BatchDescription, BatchComment = string.Empty });
					// The species is written only on the Add that resolves the batch, whether the
					// batch was found or just inserted.
					if (Specie != null)
						DBSQLBatch.UpdateSpeciesCode(MyDeclaration.SQLConnectionString, m_lngBatchID, Specie.fldSpecieCode);
					RaisePropertyChanged(nameof(BatchNoColour));
				}
				// Only the time, serial, size, net weight and batch ID are filled here; the
				// remaining arguments are passed as zeros, null and an empty string.
				DBSQLBatchDetails.Insert(MyDeclaration.SQLConnectionString, DateTime.Now, Converters.ConvertToLong(SerialNo), Size.SizeID, decWeight, m_lngBatchID, 0, 0, 0, 0, null, string.Empty, null);
				// Only the weight and serial are cleared. BatchNo stays, so the batch ID is kept
				// for the next line.
				Weight = SerialNo = string.Empty;
				LoadBatchDetails();
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
		}
		#endregion
	}
}
