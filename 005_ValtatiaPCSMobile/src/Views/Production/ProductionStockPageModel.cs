/*
 * Builds the production stock list from two databases: active products with their stock come from
 * the PCS connection and ordered quantities from the SMS connection, matched by product code. Each
 * filter command stores a species, type or category choice in a field and reloads. LoadList reads
 * those fields together with StartDate and EndDate, then swaps in a whole new collection.
 * Selection lives on each item and is changed in bulk by DeselectAllCommand.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Production
{
	/// <summary>
	/// Page model of ProductionStockPage: each active product with its stock on hand (xStock), the
	/// quantity ordered for the date range (SMS orders), its maximum level and what is left to
	/// produce, filtered by species, type and category. Written from the page's bindings.
	/// </summary>
	public class ProductionStockPageModel : BasePageModel
	{
		#region List item
		/// <summary>One product line; a tap toggles Selected, which the colour shows.</summary>
		public class ProductionListItem : INotifyPropertyChanged
		{
			private bool m_blnSelected;

			public event PropertyChangedEventHandler PropertyChanged;

			public string Type { get; set; }
			public string Code { get; set; }
			public string Product { get; set; }
			public decimal Current { get; set; }
			public decimal OQty { get; set; }
			public decimal Max { get; set; }
			/// <summary>
			/// What is left to make after stock covers the maximum level plus orders, floored at
			/// zero. For example, Max 10, OQty 5 and Current 12 give 3, while Current 20 gives -5,
			/// shown as 0.
			/// </summary>
			public decimal Balance => Math.Max(0, Max + OQty - Current);
			/// <summary>
			/// Selection overrides the balance colour. An unselected item is red only while
			/// something remains to produce.
			/// </summary>
			public Color Colour => m_blnSelected ? Color.Blue : (Balance > 0 ? Color.Red : Color.Black);

			public bool Selected
			{
				get { return m_blnSelected; }
				set
				{
					m_blnSelected = value;
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Selected)));
					// Colour is computed from the flag, so it needs its own notification.
					// DeselectAllLabel is not raised here; the bulk command raises it itself.
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Colour)));
				}
			}
		}
		#endregion

		#region Variables
		private ObservableRangeCollection<ProductionListItem> m_lstListItems = new ObservableRangeCollection<ProductionListItem>();
		private ProductionListItem m_pliSelectedItem;
		private DateTime m_dtStartDate = DateTime.Today;
		private DateTime m_dtEndDate = DateTime.Today;
		private Specie m_sSpecie;
		private DataRow m_drType;
		private DataRow m_drCategory;
		#endregion

		#region Properties
		public string Title => "Production Stock";
		/// <summary>
		/// NumberOfRecords is computed from the field, so it updates only when the whole collection
		/// is replaced through this setter, not when items are added to it.
		/// </summary>
		public ObservableRangeCollection<ProductionListItem> ListItems { get { return m_lstListItems; } set { m_lstListItems = value; RaisePropertyChanged(nameof(ListItems)); RaisePropertyChanged(nameof(NumberOfRecords)); } }
		public ProductionListItem SelectedItem { get { return m_pliSelectedItem; } set { m_pliSelectedItem = value; RaisePropertyChanged(nameof(SelectedItem)); } }
		public DateTime StartDate { get { return m_dtStartDate; } set { m_dtStartDate = value; RaisePropertyChanged(nameof(StartDate)); } }
		public DateTime EndDate { get { return m_dtEndDate; } set { m_dtEndDate = value; RaisePropertyChanged(nameof(EndDate)); } }
		public string NumberOfRecords => $"Records: {m_lstListItems.Count}";
		public string SpeciesLabel => "Species: " + (m_sSpecie?.fldSpecieDescription ?? "All");
		/// <summary>
		/// A DBNull description is not null, so it shows as an empty text rather than "All".
		/// </summary>
		public string TypeLabel => "Type: " + (m_drType?["fldProductTypeDescription"] ?? "All");
		public string CategoryLabel => "Category: " + (m_drCategory?["fldProductCategoryDescription"] ?? "All");
		public string DeselectAllLabel => m_lstListItems.Any(i => i.Selected) ? "DESELECT ALL" : "SELECT ALL";

		public Command ShowAllCommand { get; }
		public Command RefreshCommand { get; }
		public Command SelectSpeciesCommand { get; }
		public Command SelectTypeCommand { get; }
		public Command SelectCategoryCommand { get; }
		public Command DeselectAllCommand { get; }
		public Command ProductionCommand { get; }
		public Command PickingCommand { get; }
		#endregion

		#region Constructor
		public ProductionStockPageModel()
		{
			// Clears all three filters but keeps the date range before reloading.
			ShowAllCommand = new Command(async () => { m_sSpecie = null; m_drType = null; m_drCategory = null; await LoadList(); });
			RefreshCommand = new Command(async () => await LoadList());
			SelectSpeciesCommand = new Command(async () =>
			{
				// Whatever SelectFromList returns replaces the species filter, and the list is
				// reloaded straight away.
				m_sSpecie = await SelectFromList("Species", DBSQLSpecie.GetSpecies(MyDeclaration.SQLConnectionString), s => s.fldSpecieDescription);
				await LoadList();
			});
			SelectTypeCommand = new Command(async () =>
			{
				m_drType = await SelectRow("Type", "SELECT fldProductTypeID, fldProductTypeDescription FROM ProductType ORDER BY fldProductTypeOrder", "fldProductTypeDescription");
				await LoadList();
			});
			SelectCategoryCommand = new Command(async () =>
			{
				m_drCategory = await SelectRow("Category", "SELECT fldProductCategoryID, fldProductCategoryDescription FROM ProductCategory ORDER BY ProductCategorySortOrder", "fldProductCategoryDescription");
				await LoadList();
			});
			DeselectAllCommand = new Command(() =>
			{
				// Selects every item when none is selected, and otherwise clears them all. For
				// example, with three items and one selected, all three become unselected.
				bool blnSelect = !m_lstListItems.Any(i => i.Selected);
				foreach (ProductionListItem pliItem in m_lstListItems)
					pliItem.Selected = blnSelect;
				RaisePropertyChanged(nameof(DeselectAllLabel));
			});
			ProductionCommand = new Command(async () => await CoreMethods.PushPageModel<ProductionPageModel>());
			PickingCommand = new Command(async () => await CoreMethods.PushPageModel<BatchPickPageModel>());
		}

		/// <summary>
		/// Loads the list once when the page model is initialised, using today's date for both ends
		/// of the range and no filters.
		/// </summary>
		public override async void Init(object initData)
		{
			base.Init(initData);
			await LoadList();
		}
		#endregion

		#region Methods
		/// <summary>
		/// Runs the lookup query and closes the connection before the choice is shown, so no
		/// connection stays open while the user picks. Each row is labelled by the named column's
		/// text.
		/// </summary>
		private async Task<DataRow> SelectRow(string strTitle, string strSql, string strColumn)
		{
			var dtRows = new DataTable();
			using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
			{
				scConnection.Open();
				using (var sdaAdapter = new SqlDataAdapter(new SqlCommand(strSql, scConnection)))
					await sdaAdapter.FillAsync(dtRows);
			}
			return await SelectFromList(strTitle, dtRows.Rows.Cast<DataRow>().ToList(), r => r[strColumn].ToString());
		}

		/// <summary>
		/// Reads the products (with the filters) and their stock on the PCS database, then the
		/// quantities ordered between the two dates on the SMS database.
		/// </summary>
		private async Task LoadList()
		{
			try
			{
				// Paired with ScreenFinished in the finally block, so the loading screen is
				// cleared on both success and failure.
				await ScreenLoading("Loading...");
				var lstItems = new List<ProductionListItem>();
				using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
				{
					scConnection.Open();
					// CurrentQty sums StockQty minus StockQtyUsed over the product's xStock rows,
					// and is 0 when there are none. A product with no type still appears, with an
					// empty type text.
					const string strSql = "SELECT p.fldProductCode, p.fldProductDescription, ISNULL(t.fldProductTypeDescription, '') AS TypeDescription, ISNULL(p.fldProductMaxLevel, 0) AS MaxLevel, " +
						"ISNULL((SELECT SUM(s.StockQty - s.StockQtyUsed) FROM xStock s WHERE s.ProductCode = p.fldProductCode), 0) AS CurrentQty " +
						"FROM Product p LEFT JOIN ProductType t ON t.fldProductTypeID = p.fldProductTypeID " +
						"WHERE p.fldProductActive = 1 AND (@Specie IS NULL OR p.fldSpecieCode = @Specie) AND (@Type IS NULL OR p.fldProductTypeID = @Type) AND (@Category IS NULL OR p.fldProductCategoryID = @Category) " +
						"ORDER BY p.fldProductDescription";
					using (var scCommand = new SqlCommand(strSql, scConnection))
					{
						// An unset filter is sent as DBNull, which makes its "@X IS NULL" test
						// true so it matches every product.
						scCommand.Parameters.AddWithValue("@Specie", (object)m_sSpecie?.fldSpecieCode ?? DBNull.Value);
						scCommand.Parameters.AddWithValue("@Type", m_drType?["fldProductTypeID"] ?? DBNull.Value);
						scCommand.Parameters.AddWithValue("@Category", m_drCategory?["fldProductCategoryID"] ?? DBNull.Value);
						using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
						{
							while (await sdrReader.ReadAsync())
								lstItems.Add(new ProductionListItem { Code = sdrReader["fldProductCode"].ToString(), Product = sdrReader["fldProductDescription"].ToString(), Type = sdrReader["TypeDescription"].ToString(), Max = Convert.ToDecimal(sdrReader["MaxLevel"]), Current = Convert.ToDecimal(sdrReader["CurrentQty"]) });
						}
					}
				}
				// A second, separate connection is used here because order quantities come from
				// the SMS database.
				using (var scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
				{
					scConnection.Open();
					const string strSql = "SELECT p.ProductPLUCode, SUM(od.ItemQuantity) AS OrderQty FROM OrdersDetails od INNER JOIN Orders o ON o.OrderID = od.OrderID INNER JOIN Product p ON p.ProductID = od.ProductID " +
						"WHERE o.OrderCheckoutDate >= @Start AND o.OrderCheckoutDate < @End GROUP BY p.ProductPLUCode";
					using (var scCommand = new SqlCommand(strSql, scConnection))
					{
						scCommand.Parameters.AddWithValue("@Start", StartDate.Date);
						// The end bound is exclusive and one day past EndDate, so the whole last
						// day counts. With start and end both today, the range runs from today at
						// 00:00 up to tomorrow at 00:00.
						scCommand.Parameters.AddWithValue("@End", EndDate.Date.AddDays(1));
						using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
						{
							// Orders are matched to products by comparing the PLU code text with
							// the product code. Codes with no matching product are dropped, and
							// products without orders keep OQty 0.
							while (await sdrReader.ReadAsync())
								foreach (ProductionListItem pliItem in lstItems.Where(i => i.Code == sdrReader["ProductPLUCode"].ToString()))
									pliItem.OQty = Convert.ToDecimal(sdrReader["OrderQty"]);
						}
					}
				}
				// Assigned only after both queries succeed, so a failure in either leaves the
				// previous list on screen.
				ListItems = new ObservableRangeCollection<ProductionListItem>(lstItems);
				RaisePropertyChanged(nameof(SpeciesLabel));
				RaisePropertyChanged(nameof(TypeLabel));
				RaisePropertyChanged(nameof(CategoryLabel));
				// All new items start unselected, so this label goes back to "SELECT ALL".
				RaisePropertyChanged(nameof(DeselectAllLabel));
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
		#endregion
	}
}
