/*
 * Builds a Syncfusion tab-view menu from menu records and holds those records' SQL Server access.
 * GenerateTabs walks a list of MobileMenuTab objects, each carrying its MobileMenuItem list. For
 * each tab it makes a styled tab item whose content is a scroll view over a stack layout, holding
 * a heading label and one button per item. MobileMenuTab and MobileMenuItem create their tables,
 * select enabled rows ordered by their order column, and fill themselves from a DataRow by column
 * name or by cached column ordinals. Neither constructor fills a tab's Items list or an item's
 * ButtonCommand, so the caller must set both before GenerateTabs.
 */
using Syncfusion.XForms.TabView;
using System.Collections.Generic;
using System.Data;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Helpers
{
	public static class TabViewDefiner
	{
		/// <summary>
		/// IconFont is drawn with the font file named in FontIconFontFamily, so strIcon should be a
		/// glyph from that font rather than an image name.
		/// </summary>
		public static SfTabItem GenerateTab(string strTitle, string strIcon)
		{
			return new SfTabItem
			{
				Title = strTitle,
				SelectionColor = Color.White,
				TitleFontColor = Color.LightBlue,
				FontIconFontColor = Color.LightBlue,
				TitleFontSize = 16,
				FontIconFontFamily = "Font Awesome 5 Free-Solid-900.otf",
				IconFont = strIcon
			};
		}

		/// <summary>
		/// The returned layout already holds the header label as its first child, so buttons added
		/// afterwards appear below it. The bottom padding of 70 leaves empty space under the last
		/// button.
		/// </summary>
		public static StackLayout GenerateLayout(string strTitle)
		{
			StackLayout stlLayout =
					new StackLayout
					{
						Padding = new Thickness(5, 5, 5, 70),
						VerticalOptions = LayoutOptions.FillAndExpand,
						Spacing = 8
					};

			Label lblHeader =
				new Label
				{
					Text = strTitle,
					HorizontalTextAlignment = TextAlignment.Center,
					Style = new Style(typeof(Label)) {BaseResourceKey = "HeadingLabelStyle"}
				};

			stlLayout.Children.Add(lblHeader);
			return stlLayout;
		}

		public static Button GenerateButton(string strText, Command cmdCommand, bool blnEnabled = true)
		{
			Button btn =
				new Button
				{
					Text = strText,
					Command = cmdCommand,
					IsEnabled = blnEnabled,
					Style = new Style(typeof(Button)) { BaseResourceKey = "MenuButtonStyle" }
				};

			return btn;
		}

		/// <summary>
		/// Tabs are appended to stTabView.Items in list order without clearing it, so a second call
		/// adds a second set of tabs. The tab Enabled and Visible flags are not read here, so any
		/// filtering on them has to happen in the list passed in.
		/// </summary>
		public static void GenerateTabs(SfTabView stTabView, List<MobileMenuTab> lstTabs, bool blnAllEnabled)
		{
			foreach (MobileMenuTab mmtTab in lstTabs)
			{
				SfTabItem stiItem = GenerateTab(mmtTab.MobileMenuTabTitle, mmtTab.MobileMenuTabIcon);
				StackLayout stlLayout = GenerateLayout(mmtTab.MobileMenuTabTitle);
				ScrollView svView = new ScrollView();

				foreach (MobileMenuItem mmtItem in mmtTab.Items)
				{
					bool blnEnabled = mmtItem.MobileMenuItemEnabled;

					// The blnAllEnabled flag can only disable: false turns off every button, while
					// true keeps each item's own MobileMenuItemEnabled value.
					if (!blnAllEnabled)
					{
						blnEnabled = false;
					}

					stlLayout.Children.Add(GenerateButton(mmtItem.MobileMenuItemText, mmtItem.ButtonCommand, blnEnabled));
				}

				// The scroll view wraps the layout so a long list of buttons scrolls inside its
				// tab.
				svView.Content = stlLayout;
				stiItem.Content = svView;
				stTabView.Items.Add(stiItem);
			}
		}

		/// <summary>
		/// One row of the MobileMenuTab table. Its Items list is filled by the caller, not by
		/// either DataRow constructor.
		/// </summary>
		public class MobileMenuTab : Databases.SQLServer.DBSQLGeneral
		{
			public System.Guid MobileMenuTabID { get; set; } = System.Guid.Empty;
			public string MobileMenuTabTitle { get; set; } = string.Empty;
			public string MobileMenuTabIcon { get; set; } = string.Empty;
			public string MobileMenuTabHeader { get; set; } = string.Empty;
			public int MobileMenuTabOrder { get; set; }
			public bool MobileMenuTabEnabled { get; set; } = true;
			public bool MobileMenuTabVisible { get; set; } = true;


			/// <summary>
			/// Ignore keeps the item list out of the SQLite column mapping.
			/// </summary>
			[SQLite.Ignore]
			public List<MobileMenuItem> Items { get; set; } = new List<MobileMenuItem>();


			public MobileMenuTab()
			{
			}

			/// <summary>
			/// Each column is looked up by name. The Ordinals overload below instead takes
			/// positions resolved once per table and passes explicit fallbacks: 0 for order and
			/// true for both flags.
			/// </summary>
			public MobileMenuTab(DataRow drRow)
			{
				this.MobileMenuTabID = GetGuid(drRow, "MobileMenuTabID");
				this.MobileMenuTabTitle = GetString(drRow, "MobileMenuTabTitle");
				this.MobileMenuTabIcon = GetString(drRow, "MobileMenuTabIcon");
				this.MobileMenuTabHeader = GetString(drRow, "MobileMenuTabHeader");
				this.MobileMenuTabOrder = GetInt(drRow, "MobileMenuTabOrder");
				this.MobileMenuTabEnabled = GetBoolean(drRow, "MobileMenuTabEnabled");
				this.MobileMenuTabVisible = GetBoolean(drRow, "MobileMenuTabVisible");
			}

			public MobileMenuTab(DataRow drRow, Ordinals oOrds)
			{
				this.MobileMenuTabID = GetGuid(drRow, oOrds.MobileMenuTabID);
				this.MobileMenuTabTitle = GetString(drRow, oOrds.MobileMenuTabTitle);
				this.MobileMenuTabIcon = GetString(drRow, oOrds.MobileMenuTabIcon);
				this.MobileMenuTabHeader = GetString(drRow, oOrds.MobileMenuTabHeader);
				this.MobileMenuTabOrder = GetInt(drRow, oOrds.MobileMenuTabOrder, 0);
				this.MobileMenuTabEnabled = GetBoolean(drRow, oOrds.MobileMenuTabEnabled, true);
				this.MobileMenuTabVisible = GetBoolean(drRow, oOrds.MobileMenuTabVisible, true);
			}


			/// <summary>
			/// The ID column is the primary key, so duplicate IDs are rejected. The statement has
			/// no existence check, so run it only when the table is absent.
			/// </summary>
			public static async System.Threading.Tasks.Task CreateTable(SqlConnection scConnection)
			{
				string strSQL = "CREATE TABLE MobileMenuTab (MobileMenuTabID UNIQUEIDENTIFIER,MobileMenuTabTitle VARCHAR(200),MobileMenuTabIcon VARCHAR(200),MobileMenuTabHeader VARCHAR(200),MobileMenuTabOrder INT,MobileMenuTabEnabled BIT,MobileMenuTabVisible BIT, CONSTRAINT PK_MobileMenuTabID PRIMARY KEY (MobileMenuTabID));";
				await RunSQL(scConnection, strSQL);
			}

			public static async System.Threading.Tasks.Task<DataTable> GetMenuTabs(SqlConnection scConnection)
			{
				// Only enabled tabs are returned, in ascending order. The selected column names
				// match those that Ordinals looks up, so Ordinals can be built from this result.
				string strSQL = "SELECT [MobileMenuTabID],[MobileMenuTabTitle],[MobileMenuTabIcon],[MobileMenuTabHeader],[MobileMenuTabOrder],[MobileMenuTabEnabled],[MobileMenuTabVisible] FROM [MobileMenuTab] WHERE [MobileMenuTabEnabled] = 1 ORDER BY [MobileMenuTabOrder] ASC;";
				return await GetDataTable(scConnection, strSQL);
			}

			/// <summary>
			/// Caches the position of each column in a result table. Build one per DataTable and
			/// pass it to the (DataRow, Ordinals) constructor for every row, so each read is by
			/// index.
			/// </summary>
			public class Ordinals
			{
				public readonly int MobileMenuTabID;
				public readonly int MobileMenuTabTitle;
				public readonly int MobileMenuTabIcon;
				public readonly int MobileMenuTabHeader;
				public readonly int MobileMenuTabOrder;
				public readonly int MobileMenuTabEnabled;
				public readonly int MobileMenuTabVisible;

				public Ordinals(DataTable dtTable)
				{
					this.MobileMenuTabID = GetOrdinal(dtTable, "MobileMenuTabID");
					this.MobileMenuTabTitle = GetOrdinal(dtTable, "MobileMenuTabTitle");
					this.MobileMenuTabIcon = GetOrdinal(dtTable, "MobileMenuTabIcon");
					this.MobileMenuTabHeader = GetOrdinal(dtTable, "MobileMenuTabHeader");
					this.MobileMenuTabOrder = GetOrdinal(dtTable, "MobileMenuTabOrder");
					this.MobileMenuTabEnabled = GetOrdinal(dtTable, "MobileMenuTabEnabled");
					this.MobileMenuTabVisible = GetOrdinal(dtTable, "MobileMenuTabVisible");
				}
			}
		}

		/// <summary>
		/// One menu button row. MobileMenuItemTabID holds the ID of the MobileMenuTab it belongs
		/// to; grouping items into a tab's Items list is not done here.
		/// </summary>
		public class MobileMenuItem : Databases.SQLServer.DBSQLGeneral
		{
			public System.Guid MobileMenuItemID { get; set; } = System.Guid.Empty;
			public string MobileMenuItemName { get; set; } = string.Empty;
			public string MobileMenuItemText { get; set; } = string.Empty;
			public int MobileMenuItemOrder { get; set; }
			public bool MobileMenuItemEnabled { get; set; } = true;
			public bool MobileMenuItemVisible { get; set; } = true;
			public System.Guid MobileMenuItemTabID { get; set; } = System.Guid.Empty;

			/// <summary>
			/// ButtonCommand is not stored or set by the constructors. If the caller leaves it
			/// unassigned, the generated button has no command.
			/// </summary>
			[SQLite.Ignore]
			public Command ButtonCommand { get; set; }


			public MobileMenuItem()
			{
			}

			public MobileMenuItem(DataRow drRow)
			{
				this.MobileMenuItemID = GetGuid(drRow, "MobileMenuItemID");
				this.MobileMenuItemName = GetString(drRow, "MobileMenuItemName");
				this.MobileMenuItemText = GetString(drRow, "MobileMenuItemText");
				this.MobileMenuItemOrder = GetInt(drRow, "MobileMenuItemOrder");
				this.MobileMenuItemEnabled = GetBoolean(drRow, "MobileMenuItemEnabled");
				this.MobileMenuItemVisible = GetBoolean(drRow, "MobileMenuItemVisible");
				this.MobileMenuItemTabID = GetGuid(drRow, "MobileMenuItemTabID");
			}

			public MobileMenuItem(DataRow drRow, Ordinals oOrds)
			{
				this.MobileMenuItemID = GetGuid(drRow, oOrds.MobileMenuItemID);
				this.MobileMenuItemName = GetString(drRow, oOrds.MobileMenuItemName);
				this.MobileMenuItemText = GetString(drRow, oOrds.MobileMenuItemText);
				// A missing order falls back to -1 here, unlike the 0 used for tabs.
				this.MobileMenuItemOrder = GetInt(drRow, oOrds.MobileMenuItemOrder, -1);
				this.MobileMenuItemEnabled = GetBoolean(drRow, oOrds.MobileMenuItemEnabled, true);
				this.MobileMenuItemVisible = GetBoolean(drRow, oOrds.MobileMenuItemVisible, true);
				this.MobileMenuItemTabID = GetGuid(drRow, oOrds.MobileMenuItemTabID);
			}


			public static async System.Threading.Tasks.Task CreateTable(SqlConnection scConnection)
			{
				string strSQL = "CREATE TABLE MobileMenuItem (MobileMenuItemID UNIQUEIDENTIFIER,MobileMenuItemName VARCHAR(200),MobileMenuItemText VARCHAR(200),MobileMenuItemOrder INT,MobileMenuItemEnabled BIT,MobileMenuItemVisible BIT,MobileMenuItemTabID UNIQUEIDENTIFIER,CONSTRAINT PK_MobileMenuItemID PRIMARY KEY (MobileMenuItemID));";
				await RunSQL(scConnection, strSQL);
			}

			public static async System.Threading.Tasks.Task<DataTable> GetMenuItems(SqlConnection scConnection)
			{
				// Only enabled items are returned. The ordering is global across all tabs, not
				// grouped per tab.
				string strSQL = "SELECT [MobileMenuItemID],[MobileMenuItemName],[MobileMenuItemText],[MobileMenuItemOrder],[MobileMenuItemEnabled],[MobileMenuItemVisible],[MobileMenuItemTabID] FROM [MobileMenuItem] WHERE [MobileMenuItemEnabled] = 1 ORDER BY [MobileMenuItemOrder] ASC;";
				return await GetDataTable(scConnection, strSQL);
			}

			public class Ordinals
			{
				public readonly int MobileMenuItemID;
				public readonly int MobileMenuItemName;
				public readonly int MobileMenuItemText;
				public readonly int MobileMenuItemOrder;
				public readonly int MobileMenuItemEnabled;
				public readonly int MobileMenuItemVisible;
				public readonly int MobileMenuItemTabID;

				public Ordinals(DataTable dtTable)
				{
					this.MobileMenuItemID = GetOrdinal(dtTable, "MobileMenuItemID");
					this.MobileMenuItemName = GetOrdinal(dtTable, "MobileMenuItemName");
					this.MobileMenuItemText = GetOrdinal(dtTable, "MobileMenuItemText");
					this.MobileMenuItemOrder = GetOrdinal(dtTable, "MobileMenuItemOrder");
					this.MobileMenuItemEnabled = GetOrdinal(dtTable, "MobileMenuItemEnabled");
					this.MobileMenuItemVisible = GetOrdinal(dtTable, "MobileMenuItemVisible");
					this.MobileMenuItemTabID = GetOrdinal(dtTable, "MobileMenuItemTabID");
				}
			}
		}
	}
}
