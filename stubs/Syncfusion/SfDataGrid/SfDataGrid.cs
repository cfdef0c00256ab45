// Stand-in for Syncfusion's SfDataGrid (Syncfusion is not served here), written from the app's XAML and
// code: a plain Xamarin.Forms grid (a ScrollView over a StackLayout of row Grids) with a header row and
// one row per item of ItemsSource (a DataTable's DataRows; after View.Filter), each cell bound to its
// column's MappingName (an Entry bound both ways where editing is allowed). A tap on a cell selects the
// row as SelectionMode says and raises GridTapped (two taps: GridDoubleTapped); a swipe shows
// RightSwipeTemplate beside the row and raises SwipeStarted / SwipeEnded. RowIndex counts the header row
// as 0. Summary rows show their aggregates below (or above) the rows; with a LiveDataUpdateMode other
// than Default they follow the items' property changes too. The grid follows the collection's changes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Syncfusion.GridCommon.ScrollAxis;
using Xamarin.Forms;

namespace Syncfusion.Data
{
	/// <summary>
	/// The grid's rows as shown: Filter leaves rows out, RefreshFilter applies it again.
	/// </summary>
	public interface ICollectionViewAdv
	{
		Predicate<object> Filter { get; set; }
		void RefreshFilter(bool canUpdateRecord);
		void RefreshFilter();
		IList<object> Records { get; }
	}
}

namespace Syncfusion.SfDataGrid.XForms
{
	public class CurrentCellManager
	{
		public RowColumnIndex RowColumnIndex { get; internal set; }
	}

	[ContentProperty("Columns")]
	public class SfDataGrid : ContentView
	{
		#region View
		private class CollectionView : Syncfusion.Data.ICollectionViewAdv
		{
			internal readonly Syncfusion.DataSource.DataSource m_dsSource = new Syncfusion.DataSource.DataSource();

			public Predicate<object> Filter
			{
				get { return m_dsSource.Filter; }
				set { m_dsSource.Filter = value; }
			}

			public IList<object> Records
			{
				get { return m_dsSource.DisplayItems; }
			}

			public void RefreshFilter(bool canUpdateRecord)
			{
				m_dsSource.RefreshFilter();
			}

			public void RefreshFilter()
			{
				m_dsSource.RefreshFilter();
			}
		}
		#endregion

		#region Bindable properties
		public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(object), typeof(SfDataGrid), null, propertyChanged: OnItemsSourceChanged);
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(SfDataGrid), null, BindingMode.TwoWay, propertyChanged: OnSelectedItemChanged);
		public static readonly BindableProperty SelectionModeProperty = BindableProperty.Create(nameof(SelectionMode), typeof(SelectionMode), typeof(SfDataGrid), SelectionMode.None);
		public static readonly BindableProperty SelectionUnitProperty = BindableProperty.Create(nameof(SelectionUnit), typeof(SelectionUnit), typeof(SfDataGrid), SelectionUnit.Row);
		public static readonly BindableProperty NavigationModeProperty = BindableProperty.Create(nameof(NavigationMode), typeof(NavigationMode), typeof(SfDataGrid), NavigationMode.Row);
		public static readonly BindableProperty ColumnSizerProperty = BindableProperty.Create(nameof(ColumnSizer), typeof(ColumnSizer), typeof(SfDataGrid), ColumnSizer.None, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty AutoGenerateColumnsProperty = BindableProperty.Create(nameof(AutoGenerateColumns), typeof(bool), typeof(SfDataGrid), true, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty AllowEditingProperty = BindableProperty.Create(nameof(AllowEditing), typeof(bool), typeof(SfDataGrid), false, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty AllowSwipingProperty = BindableProperty.Create(nameof(AllowSwiping), typeof(bool), typeof(SfDataGrid), false);
		/// <summary>
		/// AllowSorting, AllowResizingColumn and AllowDraggingColumn are stored but never read
		/// here, so header taps don't sort and columns can't be resized or moved. Syncfusion's grid
		/// does these when the properties are true.
		/// </summary>
		public static readonly BindableProperty AllowSortingProperty = BindableProperty.Create(nameof(AllowSorting), typeof(bool), typeof(SfDataGrid), false);
		public static readonly BindableProperty AllowResizingColumnProperty = BindableProperty.Create(nameof(AllowResizingColumn), typeof(bool), typeof(SfDataGrid), false);
		public static readonly BindableProperty AllowDraggingColumnProperty = BindableProperty.Create(nameof(AllowDraggingColumn), typeof(bool), typeof(SfDataGrid), false);
		public static readonly BindableProperty AllowColumnSelectionProperty = BindableProperty.Create(nameof(AllowColumnSelection), typeof(bool), typeof(SfDataGrid), false);
		/// <summary>
		/// EditTapAction, EditorSelectionBehavior and LostFocusBehavior are never read in the stub.
		/// Because editors are live Entries, there is no tap that begins editing, no text selection
		/// when editing starts and no end of edit on lost focus, all of which Syncfusion applies.
		/// </summary>
		public static readonly BindableProperty EditTapActionProperty = BindableProperty.Create(nameof(EditTapAction), typeof(EditTapAction), typeof(SfDataGrid), EditTapAction.OnDoubleTap);
		public static readonly BindableProperty EditorSelectionBehaviorProperty = BindableProperty.Create(nameof(EditorSelectionBehavior), typeof(EditorSelectionBehavior), typeof(SfDataGrid), EditorSelectionBehavior.Default);
		public static readonly BindableProperty LostFocusBehaviorProperty = BindableProperty.Create(nameof(LostFocusBehavior), typeof(LostFocusBehavior), typeof(SfDataGrid), LostFocusBehavior.Default);
		public static readonly BindableProperty LiveDataUpdateModeProperty = BindableProperty.Create(nameof(LiveDataUpdateMode), typeof(LiveDataUpdateMode), typeof(SfDataGrid), LiveDataUpdateMode.Default);
		public static readonly BindableProperty RowHeightProperty = BindableProperty.Create(nameof(RowHeight), typeof(double), typeof(SfDataGrid), 50d, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty HeaderRowHeightProperty = BindableProperty.Create(nameof(HeaderRowHeight), typeof(double), typeof(SfDataGrid), 50d, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty GridStyleProperty = BindableProperty.Create(nameof(GridStyle), typeof(DataGridStyle), typeof(SfDataGrid), null, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty RightSwipeTemplateProperty = BindableProperty.Create(nameof(RightSwipeTemplate), typeof(DataTemplate), typeof(SfDataGrid), null);
		public static readonly BindableProperty MaxSwipeOffsetProperty = BindableProperty.Create(nameof(MaxSwipeOffset), typeof(double), typeof(SfDataGrid), 200d);
		#endregion

		#region Fields
		private readonly StackLayout m_stlRows = new StackLayout { Spacing = 0 };
		private readonly Columns m_colColumns = new Columns();
		private readonly ObservableCollection<GridTableSummaryRow> m_ocoSummaryRows = new ObservableCollection<GridTableSummaryRow>();
		private readonly ObservableCollection<object> m_ocoSelectedItems = new ObservableCollection<object>();
		private readonly CurrentCellManager m_ccmCurrentCell = new CurrentCellManager();
		private readonly DataGridStyle m_dgsDefaultStyle = new DataGridStyle();
		private CollectionView m_cvView;
		private readonly List<Grid> m_lstRowGrids = new List<Grid>();
		private Grid m_grdSwipedRow;
		private readonly Dictionary<Label, GridTableSummaryRow> m_dicSummaryLabels = new Dictionary<Label, GridTableSummaryRow>();
		#endregion

		#region Events
		public event EventHandler<GridTappedEventArgs> GridTapped;
		public event EventHandler<GridDoubleTappedEventArgs> GridDoubleTapped;
		public event EventHandler<SwipeStartedEventArgs> SwipeStarted;
		public event EventHandler<SwipeEndedEventArgs> SwipeEnded;
		public event EventHandler<GridSelectionChangedEventArgs> SelectionChanged;
		public event EventHandler<QueryRowStyleEventArgs> QueryRowStyle;
		#endregion

		#region Constructor
		public SfDataGrid()
		{
			// The header row sits in the same ScrollView as the records, so it scrolls away with
			// them; Syncfusion keeps the header row fixed while the records scroll.
			Content = new ScrollView { Orientation = ScrollOrientation.Both, Content = m_stlRows };
			m_colColumns.CollectionChanged += (sender, e) =>
			{
				foreach (GridColumn gcColumn in m_colColumns)
				{
					SetInheritedBindingContext(gcColumn, BindingContext);
					gcColumn.PropertyChanged -= Column_PropertyChanged;
					gcColumn.PropertyChanged += Column_PropertyChanged;
				}
				Rebuild();
			};
			m_ocoSummaryRows.CollectionChanged += (sender, e) => Rebuild();
		}
		#endregion

		#region Properties
		public object ItemsSource
		{
			get { return GetValue(ItemsSourceProperty); }
			set { SetValue(ItemsSourceProperty, value); }
		}

		public object SelectedItem
		{
			get { return GetValue(SelectedItemProperty); }
			set { SetValue(SelectedItemProperty, value); }
		}

		public ObservableCollection<object> SelectedItems
		{
			get { return m_ocoSelectedItems; }
		}

		public SelectionMode SelectionMode
		{
			get { return (SelectionMode)GetValue(SelectionModeProperty); }
			set { SetValue(SelectionModeProperty, value); }
		}

		public SelectionUnit SelectionUnit
		{
			get { return (SelectionUnit)GetValue(SelectionUnitProperty); }
			set { SetValue(SelectionUnitProperty, value); }
		}

		public NavigationMode NavigationMode
		{
			get { return (NavigationMode)GetValue(NavigationModeProperty); }
			set { SetValue(NavigationModeProperty, value); }
		}

		public ColumnSizer ColumnSizer
		{
			get { return (ColumnSizer)GetValue(ColumnSizerProperty); }
			set { SetValue(ColumnSizerProperty, value); }
		}

		public bool AutoGenerateColumns
		{
			get { return (bool)GetValue(AutoGenerateColumnsProperty); }
			set { SetValue(AutoGenerateColumnsProperty, value); }
		}

		public bool AllowEditing
		{
			get { return (bool)GetValue(AllowEditingProperty); }
			set { SetValue(AllowEditingProperty, value); }
		}

		public bool AllowSwiping
		{
			get { return (bool)GetValue(AllowSwipingProperty); }
			set { SetValue(AllowSwipingProperty, value); }
		}

		public bool AllowSorting
		{
			get { return (bool)GetValue(AllowSortingProperty); }
			set { SetValue(AllowSortingProperty, value); }
		}

		public bool AllowResizingColumn
		{
			get { return (bool)GetValue(AllowResizingColumnProperty); }
			set { SetValue(AllowResizingColumnProperty, value); }
		}

		public bool AllowDraggingColumn
		{
			get { return (bool)GetValue(AllowDraggingColumnProperty); }
			set { SetValue(AllowDraggingColumnProperty, value); }
		}

		public bool AllowColumnSelection
		{
			get { return (bool)GetValue(AllowColumnSelectionProperty); }
			set { SetValue(AllowColumnSelectionProperty, value); }
		}

		public EditTapAction EditTapAction
		{
			get { return (EditTapAction)GetValue(EditTapActionProperty); }
			set { SetValue(EditTapActionProperty, value); }
		}

		public EditorSelectionBehavior EditorSelectionBehavior
		{
			get { return (EditorSelectionBehavior)GetValue(EditorSelectionBehaviorProperty); }
			set { SetValue(EditorSelectionBehaviorProperty, value); }
		}

		public LostFocusBehavior LostFocusBehavior
		{
			get { return (LostFocusBehavior)GetValue(LostFocusBehaviorProperty); }
			set { SetValue(LostFocusBehaviorProperty, value); }
		}

		public LiveDataUpdateMode LiveDataUpdateMode
		{
			get { return (LiveDataUpdateMode)GetValue(LiveDataUpdateModeProperty); }
			set { SetValue(LiveDataUpdateModeProperty, value); }
		}

		public double RowHeight
		{
			get { return (double)GetValue(RowHeightProperty); }
			set { SetValue(RowHeightProperty, value); }
		}

		public double HeaderRowHeight
		{
			get { return (double)GetValue(HeaderRowHeightProperty); }
			set { SetValue(HeaderRowHeightProperty, value); }
		}

		public DataGridStyle GridStyle
		{
			get { return (DataGridStyle)GetValue(GridStyleProperty); }
			set { SetValue(GridStyleProperty, value); }
		}

		public DataTemplate RightSwipeTemplate
		{
			get { return (DataTemplate)GetValue(RightSwipeTemplateProperty); }
			set { SetValue(RightSwipeTemplateProperty, value); }
		}

		public double MaxSwipeOffset
		{
			get { return (double)GetValue(MaxSwipeOffsetProperty); }
			set { SetValue(MaxSwipeOffsetProperty, value); }
		}

		public Columns Columns
		{
			get { return m_colColumns; }
		}

		public ObservableCollection<GridTableSummaryRow> TableSummaryRows
		{
			get { return m_ocoSummaryRows; }
		}

		/// <summary>
		/// The rows as shown; null until ItemsSource is set.
		/// </summary>
		public Syncfusion.Data.ICollectionViewAdv View
		{
			get { return m_cvView; }
		}

		public CurrentCellManager CurrentCellManager
		{
			get { return m_ccmCurrentCell; }
		}

		private DataGridStyle CurrentStyle
		{
			get { return GridStyle ?? m_dgsDefaultStyle; }
		}
		#endregion

		#region Public methods
		/// <summary>
		/// Builds every row again from the items.
		/// </summary>
		public void Refresh()
		{
			m_cvView?.RefreshFilter();
			Rebuild();
		}

		/// <summary>
		/// Hides the swipe template of the swiped row.
		/// </summary>
		public void ResetSwipeOffset()
		{
			if (m_grdSwipedRow != null)
			{
				RemoveSwipeView(m_grdSwipedRow);
				m_grdSwipedRow = null;
			}
		}

		/// <summary>
		/// Focuses the editor of the cell (RowIndex 1 is the first item).
		/// </summary>
		public void BeginEdit(int rowIndex, int columnIndex)
		{
			m_ccmCurrentCell.RowColumnIndex = new RowColumnIndex(rowIndex, columnIndex);
			if (rowIndex >= 1 && rowIndex <= m_lstRowGrids.Count)
			{
				View vwCell = m_lstRowGrids[rowIndex - 1].Children.FirstOrDefault(v => Grid.GetColumn(v) == columnIndex && !(v is BoxView));
				vwCell?.Focus();
			}
		}
		#endregion

		#region Building
		protected override void OnBindingContextChanged()
		{
			base.OnBindingContextChanged();
			foreach (GridColumn gcColumn in m_colColumns)
			{
				SetInheritedBindingContext(gcColumn, BindingContext);
			}
		}

		/// <summary>
		/// A column's bound property (AllowEditing, ItemsSource...) took its value: the cells are built again.
		/// </summary>
		private void Column_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			Rebuild();
		}

		private static void OnItemsSourceChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfDataGrid sdgGrid = (SfDataGrid)bindable;
			if (sdgGrid.m_cvView == null)
			{
				sdgGrid.m_cvView = new CollectionView();
				sdgGrid.m_cvView.m_dsSource.DisplayItemsChanged += (sender, e) => sdgGrid.Rebuild();
			}
			sdgGrid.m_cvView.m_dsSource.Source = newValue as IEnumerable ?? (newValue as System.Data.DataTable)?.Rows;
		}

		private static void OnLayoutChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfDataGrid)bindable).Rebuild();
		}

		private static void OnSelectedItemChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfDataGrid sdgGrid = (SfDataGrid)bindable;
			if (sdgGrid.SelectionMode != SelectionMode.Multiple)
			{
				sdgGrid.m_ocoSelectedItems.Clear();
				if (newValue != null)
				{
					sdgGrid.m_ocoSelectedItems.Add(newValue);
				}
			}
			sdgGrid.SelectionChanged?.Invoke(sdgGrid, new GridSelectionChangedEventArgs
			{
				AddedItems = newValue == null ? new List<object>() : new List<object> { newValue },
				RemovedItems = oldValue == null ? new List<object>() : new List<object> { oldValue }
			});
			sdgGrid.ShowRowColours();
		}

		/// <summary>
		/// The columns shown: the declared ones, or one text column per public property when
		/// AutoGenerateColumns is on and none are declared.
		/// </summary>
		private List<GridColumn> ShownColumns()
		{
			if (m_colColumns.Count > 0 || !AutoGenerateColumns)
			{
				return m_colColumns.ToList();
			}
			object objFirst = m_cvView?.Records.FirstOrDefault();
			if (objFirst == null)
			{
				return new List<GridColumn>();
			}
			// Every generated column is a GridTextColumn named after a public property of the
			// first record's runtime type. Syncfusion chooses the column type from the property
			// type and, for a DataTable, generates columns from the table's columns. Here, a
			// DataRow's own CLR properties are what gets reflected.
			return objFirst.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
				.Where(p => p.GetIndexParameters().Length == 0)
				.Select(p => (GridColumn)new GridTextColumn { MappingName = p.Name })
				.ToList();
		}

		private Grid CreateRowGrid(List<GridColumn> lstColumns, double dblHeight)
		{
			Grid grdRow = new Grid { ColumnSpacing = 0, RowSpacing = 0, HeightRequest = dblHeight };
			for (int intColumn = 0; intColumn < lstColumns.Count; intColumn++)
			{
				GridColumn gcColumn = lstColumns[intColumn];
				GridLength glWidth;
				if (!double.IsNaN(gcColumn.Width) && gcColumn.Width > 0)
				{
					glWidth = new GridLength(gcColumn.Width);
				}
				else if (ColumnSizer == ColumnSizer.Star || (ColumnSizer == ColumnSizer.LastColumnFill && intColumn == lstColumns.Count - 1))
				{
					glWidth = GridLength.Star;
				}
				else if (ColumnSizer == ColumnSizer.None)
				{
					// With ColumnSizer None, a column's MinimumWidth becomes its fixed width, or
					// 100 when unset, rather than serving only as a lower bound as in Syncfusion.
					glWidth = new GridLength(double.IsNaN(gcColumn.MinimumWidth) ? 100 : gcColumn.MinimumWidth);
				}
				else
				{
					// SizeToHeader, SizeToCells and Auto all end up here as one Auto column sized
					// by Xamarin.Forms layout; Syncfusion measures the header text or the cell
					// values to size each column.
					glWidth = GridLength.Auto;
				}
				grdRow.ColumnDefinitions.Add(new ColumnDefinition { Width = glWidth });
			}
			grdRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
			return grdRow;
		}

		/// <summary>
		/// Summary rows at the top, the header row, one row per shown item, summary rows at the bottom.
		/// </summary>
		private void Rebuild()
		{
			foreach (Grid grdOld in m_lstRowGrids)
			{
				if (grdOld.BindingContext is INotifyPropertyChanged npcOld)
				{
					npcOld.PropertyChanged -= Item_PropertyChanged;
				}
			}
			m_stlRows.Children.Clear();
			m_lstRowGrids.Clear();
			m_dicSummaryLabels.Clear();
			m_grdSwipedRow = null;
			List<GridColumn> lstColumns = ShownColumns();
			IList<object> lstItems = m_cvView != null ? m_cvView.Records : new List<object>();

			AddSummaryRows(Position.Top, lstItems);

			Grid grdHeader = CreateRowGrid(lstColumns, HeaderRowHeight);
			grdHeader.BackgroundColor = CurrentStyle.GetHeaderBackgroundColor();
			for (int intColumn = 0; intColumn < lstColumns.Count; intColumn++)
			{
				GridColumn gcColumn = lstColumns[intColumn];
				View vwHeader = null;
				if (gcColumn is GridTemplateColumn gtcTemplate && gtcTemplate.HeaderTemplate != null)
				{
					object objContent = gtcTemplate.HeaderTemplate.CreateContent();
					vwHeader = objContent as View ?? (objContent as ViewCell)?.View;
				}
				if (vwHeader == null)
				{
					vwHeader = new Label
					{
						Text = gcColumn.HeaderText,
						FontAttributes = gcColumn.HeaderFontAttribute,
						HorizontalTextAlignment = gcColumn.HeaderTextAlignment,
						VerticalTextAlignment = TextAlignment.Center,
						TextColor = CurrentStyle.GetHeaderForegroundColor()
					};
				}
				grdHeader.Children.Add(vwHeader, intColumn, 0);
			}
			m_stlRows.Children.Add(grdHeader);

			// Every shown item gets its own Grid of views at once, without the row virtualisation
			// Syncfusion's grid uses, so the number of live views grows with the item count.
			for (int intItem = 0; intItem < lstItems.Count; intItem++)
			{
				Grid grdRow = CreateRow(lstColumns, lstItems[intItem], intItem + 1);
				m_lstRowGrids.Add(grdRow);
				// Both non-Default modes only recompute the summary labels here. With
				// AllowDataShaping, Syncfusion also reapplies sorting, filtering and grouping to
				// the changed record.
				if (LiveDataUpdateMode != LiveDataUpdateMode.Default && lstItems[intItem] is INotifyPropertyChanged npcItem)
				{
					npcItem.PropertyChanged += Item_PropertyChanged;
				}
				m_stlRows.Children.Add(grdRow);
			}

			AddSummaryRows(Position.Bottom, lstItems);
			ShowRowColours();
		}

		private Grid CreateRow(List<GridColumn> lstColumns, object objItem, int intRowIndex)
		{
			Grid grdRow = CreateRowGrid(lstColumns, RowHeight);
			grdRow.BindingContext = objItem;

			QueryRowStyleEventArgs qrsArgs = new QueryRowStyleEventArgs { RowData = objItem, RowIndex = intRowIndex };
			QueryRowStyle?.Invoke(this, qrsArgs);
			if (qrsArgs.Handled)
			{
				grdRow.StyleId = "Handled";
				grdRow.BackgroundColor = qrsArgs.Style.BackgroundColor;
			}

			for (int intColumn = 0; intColumn < lstColumns.Count; intColumn++)
			{
				GridColumn gcColumn = lstColumns[intColumn];
				gcColumn.BindsDataRow = objItem is System.Data.DataRow;
				View vwCell = gcColumn.CreateCell(AllowEditing && gcColumn.AllowEditing);
				if (vwCell == null)
				{
					continue;
				}
				if (qrsArgs.Handled && vwCell is Label lblCell)
				{
					lblCell.TextColor = qrsArgs.Style.ForegroundColor;
				}

				int intColumnIndex = intColumn;
				TapGestureRecognizer tgrTap = new TapGestureRecognizer();
				tgrTap.Tapped += (sender, e) => OnCellTapped(objItem, intRowIndex, intColumnIndex);
				vwCell.GestureRecognizers.Add(tgrTap);
				TapGestureRecognizer tgrDoubleTap = new TapGestureRecognizer { NumberOfTapsRequired = 2 };
				tgrDoubleTap.Tapped += (sender, e) => GridDoubleTapped?.Invoke(this, new GridDoubleTappedEventArgs { RowData = objItem, RowColumnIndex = new RowColumnIndex(intRowIndex, intColumnIndex) });
				vwCell.GestureRecognizers.Add(tgrDoubleTap);
				grdRow.Children.Add(vwCell, intColumn, 0);
			}

			SwipeGestureRecognizer sgrLeft = new SwipeGestureRecognizer { Direction = Xamarin.Forms.SwipeDirection.Left };
			sgrLeft.Swiped += (sender, e) => OnRowSwiped(grdRow, lstColumns.Count, objItem, intRowIndex, SwipeDirection.Right);
			grdRow.GestureRecognizers.Add(sgrLeft);
			SwipeGestureRecognizer sgrRight = new SwipeGestureRecognizer { Direction = Xamarin.Forms.SwipeDirection.Right };
			sgrRight.Swiped += (sender, e) => OnRowSwiped(grdRow, lstColumns.Count, objItem, intRowIndex, SwipeDirection.Left);
			grdRow.GestureRecognizers.Add(sgrRight);
			return grdRow;
		}

		/// <summary>
		/// Row colours: the selection colour for selected rows, else the row style's own (or the
		/// record / alternating colour).
		/// </summary>
		private void ShowRowColours()
		{
			for (int intRow = 0; intRow < m_lstRowGrids.Count; intRow++)
			{
				Grid grdRow = m_lstRowGrids[intRow];
				if (m_ocoSelectedItems.Contains(grdRow.BindingContext))
				{
					grdRow.BackgroundColor = CurrentStyle.GetSelectionBackgroundColor();
				}
				else if (grdRow.StyleId != "Handled")
				{
					grdRow.BackgroundColor = intRow % 2 == 0 ? CurrentStyle.GetRecordBackgroundColor() : CurrentStyle.GetAlternatingRowBackgroundColor();
				}
			}
		}

		private void AddSummaryRows(Position posPosition, IList<object> lstItems)
		{
			foreach (GridTableSummaryRow gtsRow in m_ocoSummaryRows.Where(r => r.Position == posPosition))
			{
				Label lblSummary = new Label { Text = SummaryText(gtsRow, lstItems), FontAttributes = FontAttributes.Bold, Padding = new Thickness(5) };
				m_dicSummaryLabels.Add(lblSummary, gtsRow);
				m_stlRows.Children.Add(lblSummary);
			}
		}

		/// <summary>
		/// An item's property changed (LiveDataUpdateMode other than Default): the summary rows are summed again.
		/// </summary>
		private void Item_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			foreach (KeyValuePair<Label, GridTableSummaryRow> kvpSummary in m_dicSummaryLabels)
			{
				kvpSummary.Key.Text = SummaryText(kvpSummary.Value, m_cvView.Records);
			}
		}

		/// <summary>
		/// The row's Title with each {Name} replaced by its summary column's formatted aggregate
		/// ("{Sum:N0}" sums the column and formats it N0).
		/// </summary>
		private static string SummaryText(GridTableSummaryRow gtsRow, IList<object> lstItems)
		{
			string strText = gtsRow.Title ?? string.Empty;
			foreach (GridSummaryColumn gscColumn in gtsRow.SummaryColumns)
			{
				List<double> lstValues = new List<double>();
				foreach (object objItem in lstItems)
				{
					PropertyInfo piProperty = objItem?.GetType().GetProperty(gscColumn.MappingName ?? string.Empty);
					object objValue = piProperty?.GetValue(objItem);
					if (objValue != null && objValue is IConvertible)
					{
						try
						{
							lstValues.Add(Convert.ToDouble(objValue, CultureInfo.CurrentCulture));
						}
						catch (FormatException)
						{
						}
					}
				}
				string strValue = Regex.Replace(gscColumn.Format ?? "{Sum}", @"\{(\w+)(?::([^}]*))?\}", m =>
				{
					double dblValue;
					switch (m.Groups[1].Value)
					{
						case "Count": dblValue = lstItems.Count; break;
						case "Average": dblValue = lstValues.Count == 0 ? 0 : lstValues.Average(); break;
						case "Min": dblValue = lstValues.Count == 0 ? 0 : lstValues.Min(); break;
						case "Max": dblValue = lstValues.Count == 0 ? 0 : lstValues.Max(); break;
						default: dblValue = lstValues.Sum(); break;
					}
					return m.Groups[2].Success ? dblValue.ToString(m.Groups[2].Value, CultureInfo.CurrentCulture) : dblValue.ToString(CultureInfo.CurrentCulture);
				});
				strText = strText.Replace("{" + gscColumn.Name + "}", strValue);
			}
			return strText;
		}
		#endregion

		#region Taps and swipes
		private void OnCellTapped(object objItem, int intRowIndex, int intColumnIndex)
		{
			m_ccmCurrentCell.RowColumnIndex = new RowColumnIndex(intRowIndex, intColumnIndex);
			switch (SelectionMode)
			{
				case SelectionMode.Single:
					SelectedItem = objItem;
					break;
				case SelectionMode.SingleDeselect:
					SelectedItem = Equals(SelectedItem, objItem) ? null : objItem;
					break;
				case SelectionMode.Multiple:
					if (m_ocoSelectedItems.Contains(objItem))
					{
						m_ocoSelectedItems.Remove(objItem);
					}
					else
					{
						m_ocoSelectedItems.Add(objItem);
					}
					SelectedItem = objItem;
					ShowRowColours();
					break;
			}
			GridTapped?.Invoke(this, new GridTappedEventArgs { RowData = objItem, RowColumnIndex = new RowColumnIndex(intRowIndex, intColumnIndex) });
		}

		private void OnRowSwiped(Grid grdRow, int intSwipeColumn, object objItem, int intRowIndex, SwipeDirection sdDirection)
		{
			if (!AllowSwiping)
			{
				return;
			}
			SwipeStartedEventArgs ssaStarted = new SwipeStartedEventArgs { RowData = objItem, RowIndex = intRowIndex, SwipeDirection = sdDirection };
			SwipeStarted?.Invoke(this, ssaStarted);
			if (ssaStarted.Cancel)
			{
				return;
			}
			ResetSwipeOffset();
			// Only SwipeDirection.Right shows a view. Syncfusion's LeftSwipeTemplate has no
			// counterpart in the stub, so a swipe the other way raises the events with nothing
			// shown.
			if (sdDirection == SwipeDirection.Right && RightSwipeTemplate != null)
			{
				object objContent = RightSwipeTemplate.CreateContent();
				View vwSwipe = objContent as View ?? (objContent as ViewCell)?.View;
				if (vwSwipe != null)
				{
					vwSwipe.BindingContext = objItem;
					// The row never slides: the template is put in the row's trailing Auto column
					// at the full MaxSwipeOffset width, and SwipeEnded reports that width as the
					// offset. Syncfusion moves the row with the finger and reports the offset
					// actually reached.
					vwSwipe.WidthRequest = MaxSwipeOffset;
					grdRow.Children.Add(vwSwipe, intSwipeColumn, 0);
					m_grdSwipedRow = grdRow;
				}
			}
			SwipeEnded?.Invoke(this, new SwipeEndedEventArgs { RowData = objItem, RowIndex = intRowIndex, SwipeDirection = sdDirection, SwipeOffset = MaxSwipeOffset });
		}

		private static void RemoveSwipeView(Grid grdRow)
		{
			int intSwipeColumn = grdRow.ColumnDefinitions.Count - 1;
			for (int intChild = grdRow.Children.Count - 1; intChild >= 0; intChild--)
			{
				if (Grid.GetColumn(grdRow.Children[intChild]) == intSwipeColumn)
				{
					grdRow.Children.RemoveAt(intChild);
				}
			}
		}
		#endregion
	}
}
