// Stand-in for Infragistics.Win.UltraWinGrid, written for 004_ValtatiaIPManager: UltraGrid is a
// plain DataGridView bound through a BindingSource, so it shows its DataSource, sorts on header
// clicks and by SortedColumns, and filters by its ColumnFilters (a DataView RowFilter). The layout
// objects hold the designer settings and pass the ones that change what is shown to the grid.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinGrid
{
	/// <summary>
	/// Imitates the UltraGrid object model on a DataGridView. Setting DataSource rebinds a private
	/// BindingSource, rebuilds the band's columns from the item properties and raises
	/// InitializeLayout. Column captions, visibility and formats are applied again after each data
	/// binding completes, while filter and sort changes are passed on as the BindingSource's Filter
	/// and Sort strings. Unlike UltraGrid, the appearance, border, scroll, view style and group-by
	/// box settings are only stored and change nothing on screen.
	/// </summary>
	public enum AllowAddNew { Default, Yes, No, TemplateOnBottom, TemplateOnTop, FixedAddRowOnTop, FixedAddRowOnBottom }
	public enum CellClickAction { Default, Edit, RowSelect, CellSelect, EditAndSelectText }
	public enum HeaderClickAction { Default, Select, SortSingle, SortMulti, ExternalSortSingle, ExternalSortMulti }
	public enum ScrollBounds { ScrollToLastItem, ScrollToFill }
	public enum ScrollStyle { Deferred, Immediate }
	public enum SelectType { Default, None, Single, Extended, SingleAutoDrag, ExtendedAutoDrag }
	public enum ViewStyleBand { Vertical, Horizontal, OutlookGroupBy }
	public enum AutoFitStyle { None, ResizeAllColumns, ExtendLastColumn }
	public enum FilterComparisionOperator { Equals, NotEquals, LessThan, LessThanOrEqualTo, GreaterThan, GreaterThanOrEqualTo, Like, Match, NotLike, DoesNotMatch, StartsWith, DoesNotStartWith, EndsWith, DoesNotEndWith, Contains, DoesNotContain, Custom }

	public class GroupByBox
	{
		public Appearance Appearance { get; set; }
		public Appearance BandLabelAppearance { get; set; }
		public Appearance PromptAppearance { get; set; }
		public UIElementBorderStyle BorderStyle { get; set; }
		public bool Hidden { get; set; }
	}

	public class UltraGridOverride
	{
		private readonly UltraGrid m_ugGrid;
		private CellClickAction m_ccaCellClickAction;
		private AllowAddNew m_aanAllowAddNew;
		private DefaultableBoolean m_dbAllowDelete;
		private DefaultableBoolean m_dbAllowUpdate;

		internal UltraGridOverride(UltraGrid ugGrid) { m_ugGrid = ugGrid; }

		public Appearance ActiveCellAppearance { get; set; }
		public Appearance ActiveRowAppearance { get; set; }
		public Appearance CardAreaAppearance { get; set; }
		public Appearance CellAppearance { get; set; }
		public Appearance GroupByRowAppearance { get; set; }
		public Appearance HeaderAppearance { get; set; }
		public Appearance RowAppearance { get; set; }
		public Appearance TemplateAddRowAppearance { get; set; }
		public UIElementBorderStyle BorderStyleCell { get; set; }
		public UIElementBorderStyle BorderStyleRow { get; set; }
		public int CellPadding { get; set; }
		public HeaderClickAction HeaderClickAction { get; set; }
		public HeaderStyle HeaderStyle { get; set; }
		public DefaultableBoolean RowSelectors { get; set; }
		public SelectType SelectTypeRow { get; set; }
		public SelectType SelectTypeCol { get; set; }
		public SelectType SelectTypeCell { get; set; }

		public CellClickAction CellClickAction
		{
			get { return m_ccaCellClickAction; }
			set
			{
				m_ccaCellClickAction = value;
				m_ugGrid.SelectionMode = value == CellClickAction.RowSelect ? DataGridViewSelectionMode.FullRowSelect : DataGridViewSelectionMode.CellSelect;
			}
		}

		public AllowAddNew AllowAddNew
		{
			get { return m_aanAllowAddNew; }
			set { m_aanAllowAddNew = value; m_ugGrid.AllowUserToAddRows = value != AllowAddNew.No; }
		}

		public DefaultableBoolean AllowDelete
		{
			get { return m_dbAllowDelete; }
			set { m_dbAllowDelete = value; m_ugGrid.AllowUserToDeleteRows = value != DefaultableBoolean.False; }
		}

		public DefaultableBoolean AllowUpdate
		{
			get { return m_dbAllowUpdate; }
			set { m_dbAllowUpdate = value; m_ugGrid.ReadOnly = value == DefaultableBoolean.False; }
		}
	}

	public class ColumnHeader
	{
		private readonly UltraGridColumn m_ugcColumn;
		private string m_strCaption;

		internal ColumnHeader(UltraGridColumn ugcColumn) { m_ugcColumn = ugcColumn; }

		public UltraGridColumn Column { get { return m_ugcColumn; } }

		public string Caption
		{
			get { return m_strCaption ?? m_ugcColumn.Key; }
			set { m_strCaption = value; m_ugcColumn.Apply(); }
		}
	}

	public class UltraGridColumn
	{
		private readonly UltraGridBand m_ugbBand;
		private bool m_blnHidden;
		private string m_strFormat;

		internal UltraGridColumn(UltraGridBand ugbBand, string strKey, Type typDataType)
		{
			m_ugbBand = ugbBand;
			Key = strKey;
			DataType = typDataType;
			Header = new ColumnHeader(this);
		}

		public string Key { get; }
		public Type DataType { get; }
		public ColumnHeader Header { get; }
		public int MaxWidth { get; set; }
		public bool Hidden { get { return m_blnHidden; } set { m_blnHidden = value; Apply(); } }
		public string Format { get { return m_strFormat; } set { m_strFormat = value; Apply(); } }

		/// <summary>Passes caption, visibility and format to the grid column of the same key.</summary>
		internal void Apply()
		{
			DataGridViewColumn dgcColumn = m_ugbBand.Grid.FindGridColumn(Key);
			if (dgcColumn == null) return;
			dgcColumn.HeaderText = Header.Caption;
			dgcColumn.Visible = !m_blnHidden;
			if (m_strFormat != null) dgcColumn.DefaultCellStyle.Format = m_strFormat;
		}
	}

	public class ColumnsCollection : IEnumerable<UltraGridColumn>
	{
		private readonly List<UltraGridColumn> m_lstColumns = new List<UltraGridColumn>();

		internal void Add(UltraGridColumn ugcColumn) { m_lstColumns.Add(ugcColumn); }
		public int Count { get { return m_lstColumns.Count; } }
		public UltraGridColumn this[int intIndex] { get { return m_lstColumns[intIndex]; } }

		public UltraGridColumn this[string strKey]
		{
			get
			{
				UltraGridColumn ugcColumn = m_lstColumns.FirstOrDefault(c => string.Equals(c.Key, strKey, StringComparison.OrdinalIgnoreCase));
				if (ugcColumn == null) throw new ArgumentException("Key not found: " + strKey, nameof(strKey));
				return ugcColumn;
			}
		}

		public IEnumerator<UltraGridColumn> GetEnumerator() { return m_lstColumns.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class FilterCondition
	{
		public FilterCondition(FilterComparisionOperator fcoOperator, object objCompareValue)
		{
			ComparisionOperator = fcoOperator;
			CompareValue = objCompareValue;
		}

		public FilterComparisionOperator ComparisionOperator { get; }
		public object CompareValue { get; }
	}

	public class FilterConditionsCollection : IEnumerable<FilterCondition>
	{
		private readonly List<FilterCondition> m_lstConditions = new List<FilterCondition>();
		private readonly UltraGridBand m_ugbBand;

		internal FilterConditionsCollection(UltraGridBand ugbBand) { m_ugbBand = ugbBand; }

		public int Count { get { return m_lstConditions.Count; } }

		public void Clear()
		{
			m_lstConditions.Clear();
			m_ugbBand.Grid.ApplyFilters();
		}

		public FilterCondition Add(FilterComparisionOperator fcoOperator, object objCompareValue)
		{
			FilterCondition fcCondition = new FilterCondition(fcoOperator, objCompareValue);
			m_lstConditions.Add(fcCondition);
			m_ugbBand.Grid.ApplyFilters();
			return fcCondition;
		}

		public IEnumerator<FilterCondition> GetEnumerator() { return m_lstConditions.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class ColumnFilter
	{
		internal ColumnFilter(UltraGridBand ugbBand, string strKey)
		{
			Key = strKey;
			FilterConditions = new FilterConditionsCollection(ugbBand);
		}

		public string Key { get; }
		public FilterConditionsCollection FilterConditions { get; }
	}

	public class ColumnFiltersCollection : IEnumerable<ColumnFilter>
	{
		private readonly Dictionary<string, ColumnFilter> m_dicFilters = new Dictionary<string, ColumnFilter>(StringComparer.OrdinalIgnoreCase);
		private readonly UltraGridBand m_ugbBand;

		internal ColumnFiltersCollection(UltraGridBand ugbBand) { m_ugbBand = ugbBand; }

		public ColumnFilter this[string strKey]
		{
			get
			{
				// The key must name a column of the band.
				UltraGridColumn ugcColumn = m_ugbBand.Columns[strKey];
				if (!m_dicFilters.TryGetValue(ugcColumn.Key, out ColumnFilter cfFilter))
				{
					cfFilter = new ColumnFilter(m_ugbBand, ugcColumn.Key);
					m_dicFilters.Add(ugcColumn.Key, cfFilter);
				}
				return cfFilter;
			}
		}

		public IEnumerator<ColumnFilter> GetEnumerator() { return m_dicFilters.Values.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class SortedColumnsCollection : IEnumerable<UltraGridColumn>
	{
		private readonly List<KeyValuePair<UltraGridColumn, bool>> m_lstSorted = new List<KeyValuePair<UltraGridColumn, bool>>();
		private readonly UltraGridBand m_ugbBand;

		internal SortedColumnsCollection(UltraGridBand ugbBand) { m_ugbBand = ugbBand; }

		/// <summary>Sorts the rows by the column; a group-by column is shown sorted, rows of one group together.</summary>
		public void Add(string strKey, bool blnDescending, bool blnGroupBy)
		{
			// The group-by flag is ignored, so the rows are only sorted; UltraGrid would gather
			// them under group-by rows.
			m_lstSorted.Add(new KeyValuePair<UltraGridColumn, bool>(m_ugbBand.Columns[strKey], blnDescending));
			m_ugbBand.Grid.ApplySort(string.Join(", ", m_lstSorted.Select(p => p.Key.Key + (p.Value ? " DESC" : " ASC"))));
		}

		public void Add(string strKey, bool blnDescending) { Add(strKey, blnDescending, false); }

		public IEnumerator<UltraGridColumn> GetEnumerator() { return m_lstSorted.Select(p => p.Key).GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class UltraGridBand
	{
		internal UltraGridBand(UltraGrid ugGrid)
		{
			Grid = ugGrid;
			ColumnFilters = new ColumnFiltersCollection(this);
			SortedColumns = new SortedColumnsCollection(this);
		}

		internal UltraGrid Grid { get; }
		public ColumnsCollection Columns { get; } = new ColumnsCollection();
		public ColumnFiltersCollection ColumnFilters { get; }
		public SortedColumnsCollection SortedColumns { get; }
	}

	public class BandsCollection : IEnumerable<UltraGridBand>
	{
		private readonly List<UltraGridBand> m_lstBands = new List<UltraGridBand>();

		internal void Clear() { m_lstBands.Clear(); }
		internal void Add(UltraGridBand ugbBand) { m_lstBands.Add(ugbBand); }
		public int Count { get { return m_lstBands.Count; } }
		public UltraGridBand this[int intIndex] { get { return m_lstBands[intIndex]; } }
		public IEnumerator<UltraGridBand> GetEnumerator() { return m_lstBands.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class UltraGridLayout
	{
		private readonly UltraGrid m_ugGrid;
		private AutoFitStyle m_afsAutoFitStyle;

		internal UltraGridLayout(UltraGrid ugGrid)
		{
			m_ugGrid = ugGrid;
			Override = new UltraGridOverride(ugGrid);
		}

		public Appearance Appearance { get; set; }
		public UIElementBorderStyle BorderStyle { get; set; }
		public DefaultableBoolean CaptionVisible { get; set; }
		public GroupByBox GroupByBox { get; } = new GroupByBox();
		public int MaxColScrollRegions { get; set; }
		public int MaxRowScrollRegions { get; set; }
		public UltraGridOverride Override { get; }
		public ScrollBounds ScrollBounds { get; set; }
		public ScrollStyle ScrollStyle { get; set; }
		public ViewStyleBand ViewStyleBand { get; set; }
		public BandsCollection Bands { get; } = new BandsCollection();
		public UIElement UIElement { get; } = new UIElement();

		public AutoFitStyle AutoFitStyle
		{
			get { return m_afsAutoFitStyle; }
			set
			{
				m_afsAutoFitStyle = value;
				m_ugGrid.AutoSizeColumnsMode = value == AutoFitStyle.ResizeAllColumns ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
			}
		}
	}

	/// <summary>The element under the mouse when it is over a column header.</summary>
	public class HeaderUIElement : UIElement
	{
		internal HeaderUIElement(UIElement uieParent, ColumnHeader chHeader) : base(uieParent) { Header = chHeader; }
		public ColumnHeader Header { get; }
	}

	public class UltraGridCell
	{
		private readonly DataGridViewCell m_dgcCell;
		internal UltraGridCell(DataGridViewCell dgcCell) { m_dgcCell = dgcCell; }
		/// <summary>
		/// Value can only be read here, while an UltraGrid cell's Value can also be set.
		/// </summary>
		public object Value { get { return m_dgcCell.Value; } }
	}

	public class CellsCollection
	{
		private readonly UltraGridRow m_ugrRow;
		internal CellsCollection(UltraGridRow ugrRow) { m_ugrRow = ugrRow; }

		public UltraGridCell this[string strKey]
		{
			get
			{
				DataGridViewColumn dgcColumn = m_ugrRow.Grid.FindGridColumn(strKey);
				if (dgcColumn == null) throw new ArgumentException("Key not found: " + strKey, nameof(strKey));
				return new UltraGridCell(m_ugrRow.GridRow.Cells[dgcColumn.Index]);
			}
		}
	}

	public class UltraGridRow
	{
		internal UltraGridRow(UltraGrid ugGrid, DataGridViewRow dgrRow)
		{
			Grid = ugGrid;
			GridRow = dgrRow;
			Cells = new CellsCollection(this);
		}

		internal UltraGrid Grid { get; }
		internal DataGridViewRow GridRow { get; }
		public CellsCollection Cells { get; }
		public int Index { get { return GridRow.Index; } }
		public object ListObject { get { return GridRow.DataBoundItem; } }
		public bool Selected { get { return GridRow.Selected; } set { GridRow.Selected = value; } }
	}

	public class RowsCollection : IEnumerable<UltraGridRow>
	{
		private readonly UltraGrid m_ugGrid;
		internal RowsCollection(UltraGrid ugGrid) { m_ugGrid = ugGrid; }

		private IEnumerable<DataGridViewRow> GridRows { get { return ((DataGridView)m_ugGrid).Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow); } }

		public int Count { get { return GridRows.Count(); } }
		public UltraGridRow this[int intIndex] { get { return new UltraGridRow(m_ugGrid, GridRows.ElementAt(intIndex)); } }

		/// <summary>Rows are shown flat, so every row is already open.</summary>
		public void ExpandAll(bool blnRecursive) { }

		public IEnumerator<UltraGridRow> GetEnumerator() { return GridRows.Select(r => new UltraGridRow(m_ugGrid, r)).GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class Selected
	{
		private readonly UltraGrid m_ugGrid;
		internal Selected(UltraGrid ugGrid) { m_ugGrid = ugGrid; }

		/// <summary>The selected rows, top to bottom.</summary>
		public IEnumerable<UltraGridRow> Rows
		{
			get { return ((DataGridView)m_ugGrid).SelectedRows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow).OrderBy(r => r.Index).Select(r => new UltraGridRow(m_ugGrid, r)).ToList(); }
		}
	}

	public class InitializeLayoutEventArgs : EventArgs
	{
		public InitializeLayoutEventArgs(UltraGridLayout uglLayout) { Layout = uglLayout; }
		public UltraGridLayout Layout { get; }
	}

	public delegate void InitializeLayoutEventHandler(object sender, InitializeLayoutEventArgs e);

	/// <summary>The grid: a DataGridView over a BindingSource of the given data.</summary>
	public class UltraGrid : DataGridView, ISupportInitialize
	{
		private readonly BindingSource m_bsSource = new BindingSource();
		private object m_objDataSource;

		public UltraGrid()
		{
			DisplayLayout = new UltraGridLayout(this);
			Rows = new RowsCollection(this);
			Selected = new Selected(this);
			AutoGenerateColumns = true;
			AllowUserToAddRows = false;
			DataBindingComplete += (sender, e) => { foreach (UltraGridBand ugbBand in DisplayLayout.Bands) foreach (UltraGridColumn ugcColumn in ugbBand.Columns) ugcColumn.Apply(); };
		}

		public event InitializeLayoutEventHandler InitializeLayout;

		public UltraGridLayout DisplayLayout { get; }
		public new RowsCollection Rows { get; }
		public Selected Selected { get; }

		/// <summary>The row holding the current cell, or Nothing.</summary>
		public UltraGridRow ActiveRow
		{
			get
			{
				DataGridViewRow dgrRow = CurrentRow;
				return dgrRow == null || dgrRow.IsNewRow ? null : new UltraGridRow(this, dgrRow);
			}
			set
			{
				if (value == null) { CurrentCell = null; return; }
				DataGridViewColumn dgcFirst = Columns.GetFirstColumn(DataGridViewElementStates.Visible);
				if (dgcFirst != null) CurrentCell = value.GridRow.Cells[dgcFirst.Index];
			}
		}

		public new object DataSource
		{
			get { return m_objDataSource; }
			set
			{
				m_objDataSource = value;
				// Unbinding first makes the grid rebuild its columns for the new data.
				base.DataSource = null;
				m_bsSource.DataSource = value;
				if (m_bsSource.SupportsFiltering) m_bsSource.RemoveFilter();
				if (m_bsSource.SupportsSorting) m_bsSource.RemoveSort();
				base.DataSource = m_bsSource;
				BuildLayout();
				InitializeLayout?.Invoke(this, new InitializeLayoutEventArgs(DisplayLayout));
			}
		}

		/// <summary>The rows as shown: filtered and sorted, one item per row.</summary>
		public IList ShownItems { get { return m_bsSource.List; } }

		public void BeginInit() { }
		public void EndInit() { }

		/// <summary>
		/// Only one band is built, from the top-level item properties. UltraGrid also adds child
		/// bands for related or nested lists, which this stub never does.
		/// </summary>
		private void BuildLayout()
		{
			DisplayLayout.Bands.Clear();
			UltraGridBand ugbBand = new UltraGridBand(this);
			foreach (PropertyDescriptor pdProperty in m_bsSource.GetItemProperties(null))
			{
				ugbBand.Columns.Add(new UltraGridColumn(ugbBand, pdProperty.Name, Nullable.GetUnderlyingType(pdProperty.PropertyType) ?? pdProperty.PropertyType));
			}
			DisplayLayout.Bands.Add(ugbBand);
		}

		internal DataGridViewColumn FindGridColumn(string strKey)
		{
			return Columns.Cast<DataGridViewColumn>().FirstOrDefault(c => string.Equals(c.DataPropertyName, strKey, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>Turns every column filter of the first band into one RowFilter on the data.</summary>
		internal void ApplyFilters()
		{
			if (DisplayLayout.Bands.Count == 0) return;
			List<string> lstTerms = new List<string>();
			foreach (ColumnFilter cfFilter in DisplayLayout.Bands[0].ColumnFilters)
			{
				foreach (FilterCondition fcCondition in cfFilter.FilterConditions)
				{
					string strValue = Convert.ToString(fcCondition.CompareValue) ?? "";
					switch (fcCondition.ComparisionOperator)
					{
						case FilterComparisionOperator.Contains:
							lstTerms.Add("[" + cfFilter.Key + "] LIKE '%" + EscapeLike(strValue) + "%'");
							break;
						case FilterComparisionOperator.Equals:
							lstTerms.Add("[" + cfFilter.Key + "] = '" + strValue.Replace("'", "''") + "'");
							break;
						// Only Contains and Equals become filter terms here, and any other
						// operator throws. UltraGrid also filters with the other operators, such
						// as StartsWith or LessThan.
						default:
							throw new NotSupportedException("Filter operator " + fcCondition.ComparisionOperator + " is not supported by this stand-in.");
					}
				}
			}
			m_bsSource.Filter = lstTerms.Count == 0 ? null : string.Join(" AND ", lstTerms);
		}

		internal void ApplySort(string strSort)
		{
			m_bsSource.Sort = strSort;
		}

		private static string EscapeLike(string strValue)
		{
			System.Text.StringBuilder sbValue = new System.Text.StringBuilder();
			foreach (char chrValue in strValue)
			{
				if (chrValue == '*' || chrValue == '%' || chrValue == '[' || chrValue == ']') sbValue.Append('[').Append(chrValue).Append(']');
				else if (chrValue == '\'') sbValue.Append("''");
				else sbValue.Append(chrValue);
			}
			return sbValue.ToString();
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			TrackElement(e.X, e.Y);
			base.OnMouseMove(e);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			TrackElement(e.X, e.Y);
			base.OnMouseDown(e);
		}

		/// <summary>The element under the pointer at (x, y): a column's header, or else the grid's area (cell, row header, empty space).</summary>
		private void TrackElement(int intX, int intY)
		{
			UIElement uieRoot = DisplayLayout.UIElement;
			HitTestInfo htiHit = HitTest(intX, intY);
			UltraGridColumn ugcColumn = null;
			if (htiHit.Type == DataGridViewHitTestType.ColumnHeader && htiHit.ColumnIndex >= 0 && DisplayLayout.Bands.Count > 0)
			{
				string strKey = Columns[htiHit.ColumnIndex].DataPropertyName;
				ugcColumn = DisplayLayout.Bands[0].Columns.FirstOrDefault(c => string.Equals(c.Key, strKey, StringComparison.OrdinalIgnoreCase));
			}
			uieRoot.LastElementEntered = ugcColumn == null ? new UIElement(uieRoot) : new HeaderUIElement(uieRoot, ugcColumn.Header);
		}
	}
}
