/*
 * Refreshes the local SQLite cache from the PCS and SMS SQL Server databases, one table at a time
 * in the order GetSteps lists them. Each step's flag picks the database it reads; each connection
 * is opened on the first step that needs it and shared by every later step on it. CopyTable reads
 * a table, turns its rows into model objects, and then swaps them into the cache through
 * App.Database's delete-all and insert calls. Errors are collected per step, so a failed table
 * does not stop the loop. When the loop ends, the lookups are refreshed, the menu is marked for
 * reload, and the settings are updated only when no error was recorded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>
	/// Download Data: copies the master tables from the PCS and SMS databases into the local SQLite
	/// cache as soon as the page opens, one table after the other (SyncStatus, SyncProcess). A table
	/// that fails is named in SyncResult and the others still come; the download counts as done
	/// (DownloadedDate, RequiredDownloadData cleared) only when every table came. Close is enabled
	/// when it has finished.
	/// </summary>
	public partial class DownloadPageModel : BasePageModel
	{
		#region Fields
		private string m_strSyncStatus = string.Empty;
		private bool m_blnSyncFinished;
		private string m_strSyncResult = string.Empty;
		private double m_dblSyncProcess;
		#endregion Fields

		#region Constructor
		/// <summary>
		/// CloseCommand is the only command; SyncFinished is what the page uses to let it be tapped
		/// once the download ends.
		/// </summary>
		public DownloadPageModel()
		{
			Title = "Download Data";
			CloseCommand = new Command(Close);
		}
		#endregion Constructor

		#region Properties
		public string SyncStatus
		{
			get { return m_strSyncStatus; }
			set { m_strSyncStatus = value; RaisePropertyChanged(nameof(SyncStatus)); }
		}

		public bool SyncFinished
		{
			get { return m_blnSyncFinished; }
			set { m_blnSyncFinished = value; RaisePropertyChanged(nameof(SyncFinished)); }
		}

		public string SyncResult
		{
			get { return m_strSyncResult; }
			set { m_strSyncResult = value; RaisePropertyChanged(nameof(SyncResult)); }
		}

		/// <summary>
		/// 0 to 1, the share of the tables copied.
		/// </summary>
		public double SyncProcess
		{
			get { return m_dblSyncProcess; }
			set { m_dblSyncProcess = value; RaisePropertyChanged(nameof(SyncProcess)); }
		}

		public Command CloseCommand { get; }
		#endregion Properties

		#region Life cycle
		/// <summary>
		/// Async void: the download starts as soon as the page model is initialised. Init returns
		/// to the caller at the first await, and progress reaches the page through the property
		/// changes.
		/// </summary>
		public override async void Init(object initData)
		{
			base.Init(initData);
			await DownloadDataAsync();
		}
		#endregion Life cycle

		#region Methods
		/// <summary>
		/// IsModal is passed on, so the page is popped the same way it was pushed.
		/// </summary>
		private async void Close()
		{
			try
			{
				await CoreMethods.PopPageModel(IsModal);
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
		}

		/// <summary>
		/// One table: read from SQL Server, then the cache's copy replaced by the rows.
		/// </summary>
		private static async Task CopyTable<T>(SqlConnection scConnection, Func<SqlConnection, Task<DataTable>> fnRead, Func<DataTable, Func<DataRow, T>> fnRowReader, Func<Task> fnDeleteAll, Func<List<T>, Task> fnInsert)
		{
			// The whole table is read and converted before anything is deleted. A failure there
			// leaves the cached copy as it was, and the step's error is recorded by the loop.
			DataTable dtTable = await fnRead(scConnection);
			// Called once per table, so a model's Ordinals (the column positions) are resolved
			// once from the DataTable and reused for every row.
			Func<DataRow, T> fnRow = fnRowReader(dtTable);
			List<T> lstRows = new List<T>();
			foreach (DataRow drRow in dtTable.Rows)
			{
				lstRows.Add(fnRow(drRow));
			}
			await fnDeleteAll();
			await fnInsert(lstRows);
		}

		/// <summary>
		/// The menu tables are created in the PCS database when missing (the menu is then empty).
		/// </summary>
		private static async Task CopyMenu(SqlConnection scConnection)
		{
			// Both tables are checked and created apart, so a database with only one of them gets
			// the other. A new table yields an empty menu in the cache.
			if (!DBSQLGeneral.TableExists(scConnection, null, "MobileMenuTab"))
				await MobileMenuTab.CreateTable(scConnection);
			if (!DBSQLGeneral.TableExists(scConnection, null, "MobileMenuItem"))
				await MobileMenuItem.CreateTable(scConnection);

			await CopyTable<MobileMenuTab>(scConnection, MobileMenuTab.GetMenuTabs, dt => { var o = new MobileMenuTab.Ordinals(dt); return dr => new MobileMenuTab(dr, o); }, App.Database.DeleteAllMobileMenuTabs, App.Database.InsertMobileMenuTab);
			await CopyTable<MobileMenuItem>(scConnection, MobileMenuItem.GetMenuItems, dt => { var o = new MobileMenuItem.Ordinals(dt); return dr => new MobileMenuItem(dr, o); }, App.Database.DeleteAllMobileMenuItems, App.Database.InsertMobileMenuItem);
		}

		/// <summary>
		/// The tables, each with the database it is read from (true: SMS).
		/// </summary>
		private static List<Tuple<string, bool, Func<SqlConnection, Task>>> GetSteps()
		{
			// The order of this list is the download order and sets the progress steps. Item1 is
			// the name shown and logged, Item2 picks the SMS connection when true, and Item3 runs
			// the copy on that connection.
			var db = App.Database;
			return new List<Tuple<string, bool, Func<SqlConnection, Task>>>
			{
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Operators", false, c => CopyTable<Operator>(c, Operator.GetOperatorsTableAsync, dt => { var o = new Operator.Ordinals(dt); return dr => new Operator(dr, o); }, db.DeleteAllOperators, db.InsertOperators)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Config", false, c => CopyTable<Config>(c, Config.GetConfigTableAsync, dt => { var o = new Config.Ordinals(dt); return dr => new Config(dr, o); }, db.DeleteAllConfig, db.InsertConfigs)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Products", false, c => CopyTable<Product>(c, Product.GetProductTableAsync, dt => { var o = new Product.Ordinals(dt); return dr => new Product(dr, o); }, db.DeleteAllProducts, db.InsertProducts)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Product Barcodes", false, c => CopyTable<ProductBarcode>(c, ProductBarcode.GetProductBarcodeTableAsync, dt => { var o = new ProductBarcode.Ordinals(dt); return dr => new ProductBarcode(dr, o); }, db.DeleteAllProductBarcodes, db.InsertProductBarcodes)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Product Types", false, c => CopyTable<ProductType>(c, ProductType.GetProductTypeTableAsync, dt => { var o = new ProductType.Ordinals(dt); return dr => new ProductType(dr, o); }, db.DeleteAllProductTypes, db.InsertProductTypes)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Suppliers", false, c => CopyTable<Supplier>(c, Supplier.GetSupplierTableAsync, dt => { var o = new Supplier.Ordinals(dt); return dr => new Supplier(dr, o); }, db.DeleteAllSupplier, db.InsertSuppliers)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Pallet Locations", false, c => CopyTable<PalletLocation>(c, cnn => PalletLocation.GetPalletLocationTableAsync(cnn, AppSettings.Instance.DefaultSite), dt => { var o = new PalletLocation.Ordinals(dt); return dr => new PalletLocation(dr, o); }, db.DeleteAllPalletLocations, db.InsertPalletLocations)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Log Types", false, c => CopyTable<PCSLogType>(c, PCSLogType.GetLogTypeTableAsync, dt => { var o = new PCSLogType.Ordinals(dt); return dr => new PCSLogType(dr, o); }, db.DeleteAllLogTypes, db.InsertLogTypes)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Sizes", false, c => CopyTable<PCSSize>(c, PCSSize.GetSizeTableAsync, dt => { var o = new PCSSize.Ordinals(dt); return dr => new PCSSize(dr, o); }, db.DeleteAllSize, db.InsertSizes)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Vehicles", false, c => CopyTable<Vehicle>(c, Vehicle.GetVehicleTableAsync, dt => { var o = new Vehicle.Ordinals(dt); return dr => new Vehicle(dr, o); }, db.DeleteAllVehicle, db.InsertVehicles)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Menu", false, CopyMenu),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("SMS Config", true, c => CopyTable<SMSConfig>(c, SMSConfig.GetSMSConfigTableAsync, dt => { var o = new SMSConfig.Ordinals(dt); return dr => new SMSConfig(dr, o); }, db.DeleteAllSMSConfig, db.InsertSMSConfigs)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Customers", true, c => CopyTable<Customer>(c, Customer.GetCustomerTableAsync, dt => { var o = new Customer.Ordinals(dt); return dr => new Customer(dr, o); }, db.DeleteAllCustomer, db.InsertCustomers)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("SMS Products", true, c => CopyTable<SMSProduct>(c, DBSQLSMSProduct.GetSMSProductTableAsync, dt => dr => new SMSProduct { ProductID = DBSQLGeneral.GetInt(dr, "ProductID"), ProductPLUCode = DBSQLGeneral.GetString(dr, "ProductPLUCode"), ProductDescription = DBSQLGeneral.GetString(dr, "ProductDescription"), ProductEANBarcode = DBSQLGeneral.GetString(dr, "ProductEANBarcode"), ProductPrice = DBSQLGeneral.GetDecimal(dr, "ProductPrice"), ProductWeightBased = DBSQLGeneral.GetBoolean(dr, "ProductWeightBased"), ProductLocationID = DBSQLGeneral.GetInt(dr, "ProductLocationID"), ProductWeight = DBSQLGeneral.GetDecimal(dr, "ProductWeight"), ProductTypeOrder = DBSQLGeneral.GetString(dr, "ProductTypeOrder"), ProductCost = DBSQLGeneral.GetDecimal(dr, "ProductCost") }, db.DeleteAllSMSProducts, db.InsertSMSProducts)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Companies", true, c => CopyTable<Company>(c, Company.GetCompanyTableAsync, dt => { var o = new Company.Ordinals(dt); return dr => new Company(dr, o); }, db.DeleteAllCompanies, db.InsertCompanies)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Stocktake Locations", false, c => CopyTable<StocktakeLocation>(c, DBSQLStocktakeLocation.GetStocktakeLocationTableAsync, dt => dr => new StocktakeLocation { StockTakeLocationID = DBSQLGeneral.GetLong(dr, "fldStockTakeLocationID"), StockTakeLocationDescription = DBSQLGeneral.GetString(dr, "fldStockTakeLocationDescription") }, db.DeleteAllStocktakeLocations, db.InsertStocktakeLocations)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Product Locations", true, c => CopyTable<ProductLocation>(c, ProductLocation.GetProductLocationTableAsync, dt => { var o = new ProductLocation.Ordinals(dt); return dr => new ProductLocation(dr, o); }, db.DeleteAllProductLocations, db.InsertProductLocations)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Orders Locations", true, c => CopyTable<OrdersLocation>(c, OrdersLocation.GetOrdersLocationTableAsync, dt => { var o = new OrdersLocation.Ordinals(dt); return dr => new OrdersLocation(dr, o); }, db.DeleteAllOrdersLocations, db.InsertOrdersLocations)),
				Tuple.Create<string, bool, Func<SqlConnection, Task>>("Order Templates", false, c => CopyTable<OrderTemplate>(c, OrderTemplate.GetOrderTemplateTableAsync, dt => { var o = new OrderTemplate.Ordinals(dt); return dr => new OrderTemplate(dr, o); }, db.DeleteAllOrderTemplates, db.InsertOrderTemplates)),
			};
		}

		private async Task DownloadDataAsync()
		{
			List<string> lstErrors = new List<string>();
			SyncFinished = false;
			SyncResult = string.Empty;
			SyncProcess = 0;
			try
			{
				var lstSteps = GetSteps();
				// Both connections are built up front but opened lazily in the loop. The using
				// blocks close them before RefreshLookups runs.
				using (SqlConnection scPCS = new SqlConnection(AppSettings.Instance.SQLConnectionString))
				using (SqlConnection scSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
				{
					bool blnPCSOpen = false, blnSMSOpen = false;
					for (int intStep = 0; intStep < lstSteps.Count; intStep++)
					{
						var tStep = lstSteps[intStep];
						SyncStatus = "Downloading " + tStep.Item1 + " ...";
						try
						{
							SqlConnection scConnection = tStep.Item2 ? scSMS : scPCS;
							// The open flag is set only after OpenAsync succeeds. A failed open is
							// recorded as that step's error, and the next step on the same
							// database tries to open again.
							if (tStep.Item2 ? !blnSMSOpen : !blnPCSOpen)
							{
								await scConnection.OpenAsync();
								if (tStep.Item2) blnSMSOpen = true; else blnPCSOpen = true;
							}
							await tStep.Item3(scConnection);
						}
						catch (Exception ex)
						{
							// Each message is prefixed with the step name, for example "Customers:
							// …", and SyncResult lists the messages one per line.
							lstErrors.Add(tStep.Item1 + ": " + ex.Message);
							try
							{
								// If writing the log to SQLite fails as well, the original
								// exception goes to AppSettings' own SQLite error log instead, so
								// the loop carries on.
								await App.Database.AddLog(ex);
							}
							catch (Exception)
							{
								AppSettings.Instance.LogSqliteError(ex, "DownloadPageModel");
							}
						}
						// Counted after every step, failed or not. With the 19 listed steps, the
						// first gives 1/19 ≈ 0.053 and the last gives 1. The double cast stops
						// integer division from giving 0.
						SyncProcess = (intStep + 1) / (double)lstSteps.Count;
					}
				}
				await App.Database.RefreshLookups();
			}
			catch (Exception ex)
			{
				// Errors outside a step, such as building the connections or refreshing lookups,
				// carry no table name. They still count as failures, so DownloadedDate is not set.
				lstErrors.Add(ex.Message);
			}

			// Set whether or not the download succeeded, since some tables, the menu among them,
			// may have been replaced.
			MyDeclaration.RefreshMenu = true;
			if (lstErrors.Count == 0)
			{
				// Recorded only after a download with no errors, so RequiredDownloadData stays set
				// after any failure.
				AppSettings.Instance.DownloadedDate = DateTime.Now;
				AppSettings.Instance.RequiredDownloadData = false;
				SyncStatus = "Download complete.";
				SyncResult = "All data downloaded at " + DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") + ".";
				EmitSuccess();
			}
			else
			{
				SyncStatus = "Download finished with errors.";
				SyncResult = string.Join("\n", lstErrors);
				EmitFailure();
			}
			// Set last, after the status, the result and the success or failure call.
			SyncFinished = true;
		}
		#endregion Methods
	}
}
