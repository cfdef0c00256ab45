/*
 * Runs three production jobs end to end. Each test inserts rows with SQL into the PCS and, where
 * needed, SMS databases, then logs in and opens a screen the way the menu pushes it. It works the
 * controls and commands on the main thread. It then checks both what the page shows and what was
 * written back to the database. Answers to dialogs are queued in AndroidDevice.AlertAnswers before
 * the action that raises them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.StandIn;
using Xamarin.Forms;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Production;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The batch and production stock jobs as an operator does them: from the main container, with
	/// products, stock and batches made in the PCS (and SMS) database, through the pages.
	/// </summary>
	[Collection("Start")]
	public class BatchJobsTests
	{
		/// <summary>
		/// Shared by the tests of the Start collection; it supplies the PCS and SMS connection
		/// strings and is passed to Login.
		/// </summary>
		readonly StartFixture m_sfFixture;

		public BatchJobsTests(StartFixture sfFixture)
		{
			m_sfFixture = sfFixture;
		}


		[Fact]
		public void ProductionStock_ShowsStockOrdersAndWhatToProduce_ByProduct()
		{
			// Rows go in before Login because the download at login is what brings them to the
			// device. Codes such as PSTK1 are not used by the other tests here, so their rows do
			// not change this test's figures.
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductDescription], [fldProductActive], [fldProductMaxLevel]) VALUES ('PSTK1', 'Beef mince', 1, 10)");
			// Two stock rows of PSTK1: 5 with 2 used, and 4 with none used.
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [xStock] ([StockID], [StockDate], [ProductCode], [StockQty], [StockWeight], [StockQtyUsed], [StockWeightUsed]) VALUES (@G1, @D, 'PSTK1', 5, 0, 2, 0), (@G2, @D, 'PSTK1', 4, 0, 0, 0)", ("@G1", Guid.NewGuid()), ("@G2", Guid.NewGuid()), ("@D", DateTime.Today));
			object objProductID = DataFixture.Sql(m_sfFixture.SmsConnection, "INSERT INTO [Product] ([ProductPLUCode], [ProductDescription]) VALUES ('PSTK1', 'Beef mince'); SELECT SCOPE_IDENTITY();");
			object objOrderID = DataFixture.Sql(m_sfFixture.SmsConnection, "INSERT INTO [Orders] ([CompanyID], [OrderNo], [OrderCheckoutDate]) VALUES (1, 'PS1', @D); SELECT SCOPE_IDENTITY();", ("@D", DateTime.Today));
			DataFixture.Sql(m_sfFixture.SmsConnection, "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [ItemQuantity]) VALUES (@O, @O, @P, 5)", ("@O", objOrderID), ("@P", objProductID));
			AppUser.Login(m_sfFixture);
			AppUser.Open<ProductionStockPageModel>();

			SfListView slvList = AppUser.Page.FindByName<SfListView>("slvListItems");
			ProductionStockPageModel.ProductionListItem pliItem = null;
			// The list fills asynchronously, so the test polls until the PSTK1 row appears rather
			// than reading ItemsSource once.
			AppUser.WaitFor(() => (pliItem = (slvList.ItemsSource as IEnumerable<ProductionStockPageModel.ProductionListItem>)?.FirstOrDefault(i => i.Code == "PSTK1")) != null);

			Assert.Empty(AndroidDevice.AlertsShown);
			// Current 7 is (5 − 2) + (4 − 0), OQty 5 matches the order line's quantity, and Max 10
			// is the max level. Balance 8 equals 10 − 7 + 5.
			Assert.Equal((7m, 5m, 10m, 8m), (pliItem.Current, pliItem.OQty, pliItem.Max, pliItem.Balance));
		}
		[Fact]
		public void BuildBatch_MakesTheBatch_WithALineForEachOfTwoSizes()
		{
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [Size] VALUES (731, 'FORE', 1, 0.5), (732, 'HIND', 1, 0.5)");
			AppUser.Login(m_sfFixture);
			BuildBatchPageModel bbpBuild = AppUser.Open<BuildBatchPageModel>();
			// Only sizes above 730 are counted, so sizes already in the database don't satisfy the
			// wait; both inserted sizes must be loaded before one is chosen.
			AppUser.WaitFor(() => bbpBuild.SizeList.Count(s => s.SizeID > 730) == 2);

			bbpBuild.BatchNo = "7301";
			// Each pass picks a size and weight, taps Add, and waits for that size's line before
			// the next pass, so the two adds don't overlap.
			foreach (var tLine in new[] { (731L, "50.5"), (732L, "40") })
			{
				bbpBuild.Size = bbpBuild.SizeList.First(s => s.SizeID == tLine.Item1);
				bbpBuild.Weight = tLine.Item2;
				Button btnAdd = AppUser.Page.FindByName<Button>("btnAddBatch");
				AppUser.OnMain(() => btnAdd.SendClicked());
				AppUser.WaitFor(() => bbpBuild.BatchDetailsList.Any(d => d.SizeID == tLine.Item1));
			}

			// The details list is counted only after the tab view moves to its second tab and the
			// main thread has drained.
			AppUser.OnMain(() => AppUser.Page.FindByName<Syncfusion.XForms.TabView.SfTabView>("sfTabView").SelectedIndex = 1);
			AndroidDevice.DrainMainThread();

			Assert.Empty(AndroidDevice.AlertsShown);
			Assert.Equal(2, AppUser.Page.FindByName<SfListView>("lstBatchDetails").ItemsSource.Cast<object>().Count());
			// 50.5 + 40 = 90.5, summed from batch 7301's database rows rather than from the page.
			Assert.Equal(90.5m, Convert.ToDecimal(DataFixture.Sql(m_sfFixture.PcsConnection, "SELECT SUM(d.[fldBatchDetailsWeight]) FROM [BatchDetails] d INNER JOIN [Batch] b ON b.[fldBatchID] = d.[fldBatchID] WHERE b.[fldBatchNo] = 7301")));
		}
		[Fact]
		public void BatchPick_IssuesAStockLotForEachIngredient_ToANewBatch()
		{
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductDescription], [fldProductActive]) VALUES ('BPK1', 'Flour', 1), ('BPK2', 'Beef', 1)");
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [BatchProductTemplate] ([fldBatchProductTemplateID], [fldBatchProductTemplateName], [fldBatchProductTemplateActive], [fldBatchProductTemplateProductCode]) VALUES (741, 'Pie mix', 1, 'PIE')");
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [BatchProductTemplateItems] VALUES (741, 'BPK1', 7411, 1, 0.5, NULL), (741, 'BPK2', 7412, 2, 1, NULL)");
			DataFixture.Sql(m_sfFixture.PcsConnection, "INSERT INTO [xStock] ([StockID], [StockDate], [StockBatch], [ProductCode], [StockQty], [StockWeight], [StockQtyUsed], [StockWeightUsed]) VALUES (@G1, @D, 'LOT1', 'BPK1', 10, 5, 0, 0), (@G2, @D, 'LOT2', 'BPK2', 10, 10, 0, 0)", ("@G1", Guid.NewGuid()), ("@G2", Guid.NewGuid()), ("@D", DateTime.Today));
			AppUser.Login(m_sfFixture);
			BatchPickPageModel bppPick = AppUser.Open<BatchPickPageModel>();
			// The answer is queued before the command runs, so the product prompt it raises is
			// answered with the template name Pie mix.
			AndroidDevice.AlertAnswers.Enqueue("Pie mix");
			AppUser.OnMain(() => bppPick.SelectProductCommand.Execute(null));
			AppUser.WaitFor(() => bppPick.Ingredients.Count == 2);
			AppUser.OnMain(() => AppUser.Page.FindByName<Entry>("eQty").Text = "3");

			// For each ingredient: tap its row, open Lookup, wait for exactly one available lot,
			// tap it and Select, then wait for Picked before the next.
			foreach (BatchPickPageModel.Ingredient iLine in bppPick.Ingredients)
			{
				ReceivingJobsTests.TapRow(AppUser.Page.FindByName<SfListView>("lvIngredients"), iLine);
				AppUser.OnMain(() => AppUser.Page.ToolbarItems.First(t => t.Text == "Lookup").Command.Execute(null));
				BatchViewAvailableStockPageModel bvsStock = null;
				AppUser.WaitFor(() => (bvsStock = AppUser.Page.BindingContext as BatchViewAvailableStockPageModel)?.AvailableStock.Count == 1);
				ReceivingJobsTests.TapRow(PageTests.Descendants(AppUser.Page).OfType<Syncfusion.SfDataGrid.XForms.SfDataGrid>().First(), bvsStock.AvailableStock[0]);
				AppUser.OnMain(() => bvsStock.SelectCommand.Execute(null));
				AppUser.WaitFor(() => iLine.IssueStatus == "Picked");
			}
			AppUser.OnMain(() => bppPick.SelectBatchCommand.Execute(null));
			ProductBatchSelectPageModel pbsBatch = null;
			AppUser.WaitFor(() => (pbsBatch = AppUser.Page.BindingContext as ProductBatchSelectPageModel) != null);
			pbsBatch.NewBatchNo = "7401";
			AppUser.OnMain(() => pbsBatch.NewBatchPopupOkCommand.Execute(null));
			AppUser.WaitFor(() => bppPick.PrintActive);
			AppUser.OnMain(() => PageTests.Descendants(AppUser.Page).OfType<Button>().First(b => b.Text == "PRINT").SendClicked());
			AppUser.WaitFor(() => bppPick.PrintBatchActive);

			// Only alerts mentioning Select Product may have been shown.
			Assert.DoesNotContain(AndroidDevice.AlertsShown, a => !a.Contains("Select Product"));
			const string strUsed = "SELECT SUM([StockQtyUsed]), SUM([StockWeightUsed]) FROM [xStock] WHERE [ProductCode] IN ('BPK1', 'BPK2')";
			// The Sql helper's result is read as one value, so the query runs twice: once for the
			// quantity sum and once with it removed, for the weight sum across both lots.
			Assert.Equal((9m, 7.5m), (Convert.ToDecimal(DataFixture.Sql(m_sfFixture.PcsConnection, strUsed)), Convert.ToDecimal(DataFixture.Sql(m_sfFixture.PcsConnection, strUsed.Replace("SUM([StockQtyUsed]), ", "")))));
			// Two transactions are recorded against new batch 7401 and template 741, one per
			// ingredient.
			Assert.Equal(2, Convert.ToInt32(DataFixture.Sql(m_sfFixture.PcsConnection, "SELECT COUNT(*) FROM [xStockTransactions] WHERE [StockTransactionNewBatch] = '7401' AND [BatchProductTemplateID] = 741")));
			Assert.Equal(1, Convert.ToInt32(DataFixture.Sql(m_sfFixture.PcsConnection, "SELECT COUNT(*) FROM [BatchBuildProducts] bb INNER JOIN [Batch] b ON b.[fldBatchID] = bb.[fldBatchNo] WHERE b.[fldBatchNo] = 7401")));

			// A master operator disposes the rest of the partly used LOT1 to waste: all of it is used.
			Helpers.AppSettings.Instance.Operator.OperatorMaster = true;
			AppUser.OnMain(() => AppUser.Page.ToolbarItems.First(t => t.Text == "Lookup").Command.Execute(null));
			BatchViewAvailableStockPageModel bvsWaste = null;
			AppUser.WaitFor(() => (bvsWaste = AppUser.Page.BindingContext as BatchViewAvailableStockPageModel)?.AvailableStock.Count == 1);
			ReceivingJobsTests.TapRow(PageTests.Descendants(AppUser.Page).OfType<Syncfusion.SfDataGrid.XForms.SfDataGrid>().First(), bvsWaste.AvailableStock[0]);
			// true answers the yes/no question raised when Waste is clicked.
			AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.OnMain(() => PageTests.Descendants(AppUser.Page).OfType<Button>().First(b => b.Text == "Waste").SendClicked());
			const string strLot1 = "SELECT COUNT(*) FROM [xStock] WHERE [StockBatch] = 'LOT1' AND [StockQtyUsed] = 10 AND [StockWeightUsed] = 5";
			// The database is polled because the click returns before the update lands. LOT1
			// counts as fully used when its used quantity and weight equal its 10 and 5.
			AppUser.WaitFor(() => Convert.ToInt32(DataFixture.Sql(m_sfFixture.PcsConnection, strLot1)) == 1);
			Assert.Equal(1, Convert.ToInt32(DataFixture.Sql(m_sfFixture.PcsConnection, strLot1)));
		}
	}
}
