using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Production
{
	/// <summary>
	/// Page model of BatchPickPage: a product with a batch product template (its ingredients) is built
	/// into a batch: the quantity sets each ingredient's total, a stock lot is picked for each line
	/// (Lookup: BatchViewAvailableStockPageModel), the batch is chosen (ProductBatchSelectPageModel) and
	/// Print issues the picked lines to the batch (xStock used, xStockTransactions, BatchBuildProducts).
	/// Written from the page's bindings and handlers. The Methods tab stays empty: no table or class
	/// holds machine methods.
	/// </summary>
	public class BatchPickPageModel : BasePageModel
	{
		#region List item
		/// <summary>One ingredient of the template with the stock lot picked for it.</summary>
		public class Ingredient : INotifyPropertyChanged
		{
			private xStock m_xsStock;
			private decimal m_decInStockQty, m_decSelectedQty;
			private string m_strIssueStatus = "Open";

			public event PropertyChangedEventHandler PropertyChanged;

			public BatchProductTemplateItems Item { get; set; }
			public string ItemNo => Item.fldProductCode;
			public string ItemDescription => Item.fldProductDescription;
			public decimal SelectedWgt { get; set; }
			public decimal InStockQty { get { return m_decInStockQty; } set { m_decInStockQty = value; Notify(nameof(InStockQty)); } }
			public decimal SelectedQty { get { return m_decSelectedQty; } set { m_decSelectedQty = value; Notify(nameof(SelectedQty)); } }
			public string IssueStatus { get { return m_strIssueStatus; } set { m_strIssueStatus = value; Notify(nameof(IssueStatus)); } }
			public string BatchNo => m_xsStock?.StockBatch;

			/// <summary>The lot picked: as much of the line's total as the lot has left.</summary>
			public xStock Stock
			{
				get { return m_xsStock; }
				set
				{
					m_xsStock = value;
					decimal decQtyLeft = value.StockQty - value.StockQtyUsed;
					SelectedQty = Math.Min(Item.TotalQty, decQtyLeft);
					SelectedWgt = decQtyLeft > 0 ? Math.Round((value.StockWeight - value.StockWeightUsed) * SelectedQty / decQtyLeft, 3) : 0;
					IssueStatus = "Picked";
					Notify(nameof(BatchNo));
				}
			}

			private void Notify(string strName)
			{
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strName));
			}
		}
		#endregion

		#region Variables
		private BatchProductTemplate m_bptTemplate;
		private Batch m_bBatch;
		private string m_strProductDescription = string.Empty, m_strQuantity = string.Empty, m_strWeight = string.Empty;
		private List<Ingredient> m_lstIngredients = new List<Ingredient>();
		private Ingredient m_iSelectedItem;
		#endregion

		#region Properties
		public string ProductDescription { get { return m_strProductDescription; } set { m_strProductDescription = value; RaisePropertyChanged(nameof(ProductDescription)); } }
		public string Quantity { get { return m_strQuantity; } set { m_strQuantity = value; RaisePropertyChanged(nameof(Quantity)); } }
		public string Weight { get { return m_strWeight; } set { m_strWeight = value; RaisePropertyChanged(nameof(Weight)); } }
		public string BatchNo => m_bBatch?.BatchNo.ToString();
		public List<Ingredient> Ingredients { get { return m_lstIngredients; } set { m_lstIngredients = value; RaisePropertyChanged(nameof(Ingredients)); RaiseActive(); } }
		public Ingredient SelectedItem { get { return m_iSelectedItem; } set { m_iSelectedItem = value; RaisePropertyChanged(nameof(SelectedItem)); } }
		/// <summary>The row swiped (the page sets it), which selects that ingredient.</summary>
		public int ItemIndex { set { SelectedItem = value >= 0 && value < m_lstIngredients.Count ? m_lstIngredients[value] : null; } }
		public List<object> Methods { get; } = new List<object>();
		public object SelectedMethod { get; set; }
		public bool PrintMethodActive => false;
		public bool PrintPickSlipActive => m_bBatch != null && m_bptTemplate != null;
		public bool PrintActive => m_bBatch != null && m_lstIngredients.Any(i => i.IssueStatus == "Picked");
		public bool PrintBatchActive => m_bBatch != null && m_lstIngredients.Any(i => i.IssueStatus == "Issued");

		public Command SelectProductCommand { get; }
		public Command SelectBatchCommand { get; }
		public Command LookupCommand { get; }
		public Command PrintCommand { get; }
		public Command PrintBatchCommand { get; }
		public Command PrintPickSlipCommand { get; }
		#endregion

		#region Constructor
		public BatchPickPageModel()
		{
			SelectProductCommand = new Command(async () => await SelectProduct());
			SelectBatchCommand = new Command(async () =>
			{
				if (m_bptTemplate != null)
					await CoreMethods.PushPageModel<ProductBatchSelectPageModel>((int)m_bptTemplate.fldBatchProductTemplateID);
			});
			LookupCommand = new Command(async () =>
			{
				if (SelectedItem == null || SelectedItem.Item.TotalQty <= 0)
					await Alert("Enter the quantity and select an ingredient first.");
				else
					await CoreMethods.PushPageModel<BatchViewAvailableStockPageModel>(App.Database.GetProductByCode(SelectedItem.ItemNo));
			});
			PrintCommand = new Command(async () => await IssuePicked());
			PrintBatchCommand = new Command(async () => await PrintJob(AppSettings.Instance.MobileLabelPrinterID, "Batch"));
			PrintPickSlipCommand = new Command(async () => await PrintJob(AppSettings.Instance.MobileReportPrinterID, "BatchPickSlip"));
		}

		/// <summary>A stock lot (Lookup) goes to the selected ingredient; a batch (Batch) is the one built.</summary>
		public override void ReverseInit(object returnedData)
		{
			base.ReverseInit(returnedData);
			if (returnedData is xStock xsStock && SelectedItem != null)
				SelectedItem.Stock = xsStock;
			else if (returnedData is Batch bBatch)
				m_bBatch = bBatch;
			RaisePropertyChanged(nameof(BatchNo));
			RaiseActive();
		}
		#endregion

		#region Methods
		private void RaiseActive()
		{
			RaisePropertyChanged(nameof(PrintActive));
			RaisePropertyChanged(nameof(PrintBatchActive));
			RaisePropertyChanged(nameof(PrintPickSlipActive));
		}

		/// <summary>Each ingredient's totals for the quantity typed (the template's amounts per unit).</summary>
		public void LoadTotalQtyWgt()
		{
			SetTotals(Converters.ConvertToDecimal(Quantity));
		}

		/// <summary>The weight of the batch: the ingredients' total weights.</summary>
		public void LoadTotalWgt()
		{
			Weight = m_lstIngredients.Sum(i => i.Item.TotalWgt).ToString("0.###");
		}

		/// <summary>Each ingredient's totals for the weight typed, in the template's proportions.</summary>
		public void LoadTotalQty()
		{
			decimal decTemplateWgt = m_lstIngredients.Sum(i => i.Item.fldBatchProductTemplateWeight);
			if (decTemplateWgt > 0)
				SetTotals(Converters.ConvertToDecimal(Weight) / decTemplateWgt);
		}

		private void SetTotals(decimal decFactor)
		{
			foreach (Ingredient iLine in m_lstIngredients)
			{
				iLine.Item.TotalQty = iLine.Item.fldBatchProductTemplateQuantity * decFactor;
				iLine.Item.TotalWgt = iLine.Item.fldBatchProductTemplateWeight * decFactor;
			}
		}

		/// <summary>The product (an active batch product template) and its ingredients with the stock on hand.</summary>
		private async Task SelectProduct()
		{
			try
			{
				BatchProductTemplate bptTemplate = await SelectFromList("Select Product", await BatchProductTemplate.GetProducts(MyDeclaration.SQLConnectionString, "", "", true), t => t.fldBatchProductTemplateName);
				if (bptTemplate == null)
					return;
				await ScreenLoading("Loading...");
				var lstLines = new List<Ingredient>();
				using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					await scConnection.OpenAsync();
					foreach (BatchProductTemplateItems bptiItem in await BatchProductTemplateItems.GetBuildItems(scConnection, (int)bptTemplate.fldBatchProductTemplateID))
						lstLines.Add(new Ingredient { Item = bptiItem, InStockQty = (await xStock.GetAvailableStock(scConnection, bptiItem.fldProductCode)).Sum(s => s.StockQty - s.StockQtyUsed) });
				}
				m_bptTemplate = bptTemplate;
				m_bBatch = null;
				ProductDescription = bptTemplate.fldBatchProductTemplateProductCode + " - " + bptTemplate.fldBatchProductTemplateName;
				RaisePropertyChanged(nameof(BatchNo));
				Ingredients = lstLines;
				LoadTotalQtyWgt();
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
			finally
			{
				ScreenFinished();
			}
		}

		/// <summary>
		/// Issues the picked lines to the batch: each lot's used quantity and weight grow by what was
		/// picked, a stock transaction names the new batch, and the batch is listed as built from the
		/// template.
		/// </summary>
		private async Task IssuePicked()
		{
			try
			{
				await ScreenLoading("Please wait");
				using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					await scConnection.OpenAsync();
					foreach (Ingredient iLine in m_lstIngredients.Where(i => i.IssueStatus == "Picked"))
					{
						await DBSQLXStock.UpdateAsync(scConnection, iLine.Stock.StockID, new SqlParameter("@StockQtyUsed", iLine.Stock.StockQtyUsed + iLine.SelectedQty), new SqlParameter("@StockWeightUsed", iLine.Stock.StockWeightUsed + iLine.SelectedWgt));
						await xStockTransactions.InsertAsync(scConnection, iLine.Stock.StockID, DateTime.Now, iLine.SelectedQty, iLine.SelectedWgt, BatchNo, iLine.Item.fldBatchProductTemplateDetailsID, Converters.ConvertToDecimal(Quantity), Converters.ConvertToDecimal(Weight), m_bptTemplate.fldBatchProductTemplateID);
						iLine.Item.PickedQty += iLine.SelectedQty;
						iLine.Item.PickedWgt += iLine.SelectedWgt;
						iLine.InStockQty -= iLine.SelectedQty;
						iLine.IssueStatus = "Issued";
					}
					using (var scCommand = new SqlCommand("INSERT INTO [BatchBuildProducts] ([BatchBuildDate], [fldBatchNo], [fldBatchProductTemplateID]) VALUES (@BatchBuildDate, @BatchID, @TemplateID)", scConnection))
					{
						scCommand.Parameters.AddWithValue("@BatchBuildDate", DateTime.Now);
						scCommand.Parameters.AddWithValue("@BatchID", m_bBatch.BatchID);
						scCommand.Parameters.AddWithValue("@TemplateID", m_bptTemplate.fldBatchProductTemplateID);
						await scCommand.ExecuteNonQueryAsync();
					}
				}
				RaiseActive();
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
			finally
			{
				ScreenFinished();
			}
		}

		/// <summary>Sends the batch's label or pick slip (by batch ID) to the mobile printer.</summary>
		private async Task PrintJob(int intPrinterID, string strLabelType)
		{
			try
			{
				if (!AppSettings.Instance.MobilePrintingAvailable)
					throw new AlertException("Mobile Printing not available!");
				if (await DBSQLMobileLabelPrinter.PrintLabelAsync(MyDeclaration.SQLConnectionString, intPrinterID, m_bBatch.BatchID, strLabelType, 1) > 0)
					await Alert("Alert", "Batch (" + BatchNo + ") has been sent to the printer!", "OK");
				else
					await Error("Error", "Print unsuccessful!", "OK");
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
		}
		#endregion
	}
}
