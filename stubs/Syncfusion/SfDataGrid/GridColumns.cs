// Stand-in for Syncfusion's SfDataGrid columns, summary rows, grid style and event args (Syncfusion is
// not served here), written from the app's XAML and code: each column names the item property (or the
// DataRow's column) it shows (MappingName), its header and format; a column is a BindableObject so its
// properties can be bound in XAML.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using Syncfusion.GridCommon.ScrollAxis;
using Xamarin.Forms;

namespace Syncfusion.GridCommon.ScrollAxis
{
	public struct RowColumnIndex
	{
		public RowColumnIndex(int rowIndex, int columnIndex)
		{
			RowIndex = rowIndex;
			ColumnIndex = columnIndex;
		}

		public int RowIndex { get; set; }
		public int ColumnIndex { get; set; }
	}
}

namespace Syncfusion.SfDataGrid.XForms
{
	#region Enums
	public enum ColumnSizer
	{
		None,
		LastColumnFill,
		Star,
		SizeToHeader,
		SizeToCells,
		Auto
	}

	public enum SelectionMode
	{
		None,
		Single,
		SingleDeselect,
		Multiple
	}

	public enum SelectionUnit
	{
		Row,
		Cell
	}

	public enum NavigationMode
	{
		Row,
		Cell
	}

	public enum EditTapAction
	{
		OnTap,
		OnDoubleTap
	}

	public enum EditorSelectionBehavior
	{
		Default,
		SelectAll,
		MoveLast
	}

	public enum LostFocusBehavior
	{
		Default,
		EndEditCurrentCell
	}

	public enum LiveDataUpdateMode
	{
		Default,
		AllowDataShaping,
		AllowSummaryUpdate
	}

	public enum SwipeDirection
	{
		Left,
		Right
	}

	public enum Position
	{
		Top,
		Bottom
	}

	public enum SummaryType
	{
		CountAggregate,
		Int32Aggregate,
		DoubleAggregate,
		Custom
	}
	#endregion

	#region Columns
	public class GridColumn : BindableObject
	{
		public static readonly BindableProperty MappingNameProperty = BindableProperty.Create(nameof(MappingName), typeof(string), typeof(GridColumn), null);
		public static readonly BindableProperty HeaderTextProperty = BindableProperty.Create(nameof(HeaderText), typeof(string), typeof(GridColumn), null);
		public static readonly BindableProperty HeaderFontAttributeProperty = BindableProperty.Create(nameof(HeaderFontAttribute), typeof(FontAttributes), typeof(GridColumn), FontAttributes.None);
		public static readonly BindableProperty TextAlignmentProperty = BindableProperty.Create(nameof(TextAlignment), typeof(TextAlignment), typeof(GridColumn), TextAlignment.Center);
		public static readonly BindableProperty HeaderTextAlignmentProperty = BindableProperty.Create(nameof(HeaderTextAlignment), typeof(TextAlignment), typeof(GridColumn), TextAlignment.Center);
		public static readonly BindableProperty AllowEditingProperty = BindableProperty.Create(nameof(AllowEditing), typeof(bool), typeof(GridColumn), true);
		public static readonly BindableProperty AllowFocusProperty = BindableProperty.Create(nameof(AllowFocus), typeof(bool), typeof(GridColumn), true);
		public static readonly BindableProperty MinimumWidthProperty = BindableProperty.Create(nameof(MinimumWidth), typeof(double), typeof(GridColumn), double.NaN);
		/// <summary>
		/// Nothing in the stub reads MaximumWidth, so a column is never capped by it; Syncfusion's
		/// grid limits the column's width to this value.
		/// </summary>
		public static readonly BindableProperty MaximumWidthProperty = BindableProperty.Create(nameof(MaximumWidth), typeof(double), typeof(GridColumn), double.NaN);
		public static readonly BindableProperty WidthProperty = BindableProperty.Create(nameof(Width), typeof(double), typeof(GridColumn), double.NaN);
		public static readonly BindableProperty FormatProperty = BindableProperty.Create(nameof(Format), typeof(string), typeof(GridColumn), null);

		public string MappingName
		{
			get { return (string)GetValue(MappingNameProperty); }
			set { SetValue(MappingNameProperty, value); }
		}

		public string HeaderText
		{
			get { return (string)GetValue(HeaderTextProperty) ?? MappingName; }
			set { SetValue(HeaderTextProperty, value); }
		}

		public FontAttributes HeaderFontAttribute
		{
			get { return (FontAttributes)GetValue(HeaderFontAttributeProperty); }
			set { SetValue(HeaderFontAttributeProperty, value); }
		}

		public TextAlignment TextAlignment
		{
			get { return (TextAlignment)GetValue(TextAlignmentProperty); }
			set { SetValue(TextAlignmentProperty, value); }
		}

		public TextAlignment HeaderTextAlignment
		{
			get { return (TextAlignment)GetValue(HeaderTextAlignmentProperty); }
			set { SetValue(HeaderTextAlignmentProperty, value); }
		}

		public bool AllowEditing
		{
			get { return (bool)GetValue(AllowEditingProperty); }
			set { SetValue(AllowEditingProperty, value); }
		}

		public bool AllowFocus
		{
			get { return (bool)GetValue(AllowFocusProperty); }
			set { SetValue(AllowFocusProperty, value); }
		}

		public double MinimumWidth
		{
			get { return (double)GetValue(MinimumWidthProperty); }
			set { SetValue(MinimumWidthProperty, value); }
		}

		public double MaximumWidth
		{
			get { return (double)GetValue(MaximumWidthProperty); }
			set { SetValue(MaximumWidthProperty, value); }
		}

		public double Width
		{
			get { return (double)GetValue(WidthProperty); }
			set { SetValue(WidthProperty, value); }
		}

		/// <summary>
		/// .NET format of the shown value ("F2", "dd/MM/yy HH:mm").
		/// </summary>
		public string Format
		{
			get { return (string)GetValue(FormatProperty); }
			set { SetValue(FormatProperty, value); }
		}

		/// <summary>
		/// The rows are a DataTable's: the cells bind the row's column named MappingName.
		/// </summary>
		internal bool BindsDataRow { get; set; }

		/// <summary>
		/// The path of the cell's binding.
		/// </summary>
		internal string CellPath
		{
			get { return BindsDataRow ? "[" + MappingName + "]" : MappingName; }
		}

		/// <summary>
		/// The string format of the cell's binding.
		/// </summary>
		internal virtual string CellStringFormat
		{
			get { return string.IsNullOrEmpty(Format) ? null : "{0:" + Format + "}"; }
		}

		/// <summary>
		/// The cell's view for one row (its BindingContext is the row's item): a label, or an entry
		/// bound both ways while editing is allowed.
		/// </summary>
		internal virtual View CreateCell(bool blnEditable)
		{
			if (blnEditable && !string.IsNullOrEmpty(MappingName))
			{
				// While editing is allowed, the cell is an Entry from the moment the row is built.
				// In Syncfusion, a display cell switches to an editor only when the cell is tapped
				// or double-tapped.
				Entry entCell = new Entry { HorizontalTextAlignment = TextAlignment };
				entCell.SetBinding(Entry.TextProperty, new Binding(CellPath, BindingMode.TwoWay));
				return entCell;
			}
			Label lblCell = new Label { HorizontalTextAlignment = TextAlignment, VerticalTextAlignment = TextAlignment.Center };
			if (!string.IsNullOrEmpty(MappingName))
			{
				lblCell.SetBinding(Label.TextProperty, new Binding(CellPath, BindingMode.OneWay, stringFormat: CellStringFormat));
			}
			return lblCell;
		}
	}

	public class GridTextColumn : GridColumn
	{
	}

	public class GridNumericColumn : GridColumn
	{
		public static readonly BindableProperty NumberDecimalDigitsProperty = BindableProperty.Create(nameof(NumberDecimalDigits), typeof(int), typeof(GridNumericColumn), 2);

		public int NumberDecimalDigits
		{
			get { return (int)GetValue(NumberDecimalDigitsProperty); }
			set { SetValue(NumberDecimalDigitsProperty, value); }
		}

		internal override string CellStringFormat
		{
			get { return string.IsNullOrEmpty(Format) ? "{0:F" + NumberDecimalDigits + "}" : base.CellStringFormat; }
		}

		internal override View CreateCell(bool blnEditable)
		{
			View vwCell = base.CreateCell(blnEditable);
			if (vwCell is Entry entCell)
			{
				entCell.Keyboard = Keyboard.Numeric;
			}
			return vwCell;
		}
	}

	public class GridDateTimeColumn : GridColumn
	{
		internal override View CreateCell(bool blnEditable)
		{
			// The editable flag is dropped, so these cells stay read-only labels; Syncfusion's
			// GridDateTimeColumn edits its value with a date picker.
			return base.CreateCell(false);
		}
	}

	/// <summary>
	/// Shows the value; while editing, a picker of ItemsSource bound both ways to the value.
	/// </summary>
	public class GridPickerColumn : GridColumn
	{
		public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(IEnumerable), typeof(GridPickerColumn), null);

		public IEnumerable ItemsSource
		{
			get { return (IEnumerable)GetValue(ItemsSourceProperty); }
			set { SetValue(ItemsSourceProperty, value); }
		}

		internal override View CreateCell(bool blnEditable)
		{
			if (!blnEditable || string.IsNullOrEmpty(MappingName))
			{
				return base.CreateCell(false);
			}
			Picker pkrCell = new Picker { ItemsSource = ItemsSource as IList ?? new ArrayList() };
			if (ItemsSource != null && !(ItemsSource is IList))
			{
				foreach (object objItem in ItemsSource)
				{
					pkrCell.ItemsSource.Add(objItem);
				}
			}
			pkrCell.SetBinding(Picker.SelectedItemProperty, new Binding(CellPath, BindingMode.TwoWay));
			return pkrCell;
		}
	}

	/// <summary>
	/// Cells and header come from templates.
	/// </summary>
	public class GridTemplateColumn : GridColumn
	{
		public static readonly BindableProperty CellTemplateProperty = BindableProperty.Create(nameof(CellTemplate), typeof(DataTemplate), typeof(GridTemplateColumn), null);
		public static readonly BindableProperty HeaderTemplateProperty = BindableProperty.Create(nameof(HeaderTemplate), typeof(DataTemplate), typeof(GridTemplateColumn), null);

		public DataTemplate CellTemplate
		{
			get { return (DataTemplate)GetValue(CellTemplateProperty); }
			set { SetValue(CellTemplateProperty, value); }
		}

		public DataTemplate HeaderTemplate
		{
			get { return (DataTemplate)GetValue(HeaderTemplateProperty); }
			set { SetValue(HeaderTemplateProperty, value); }
		}

		internal override View CreateCell(bool blnEditable)
		{
			if (CellTemplate == null)
			{
				return base.CreateCell(blnEditable);
			}
			object objContent = CellTemplate.CreateContent();
			return objContent as View ?? (objContent as ViewCell)?.View;
		}
	}

	public class Columns : ObservableCollection<GridColumn>
	{
	}
	#endregion

	#region Summaries
	public class GridSummaryColumn
	{
		public string Name { get; set; }
		public string MappingName { get; set; }

		/// <summary>
		/// "{Sum:N0}": the aggregate (Sum, Count, Average, Min, Max) and its .NET format.
		/// </summary>
		public string Format { get; set; }
		/// <summary>
		/// Nothing in the stub reads this: the aggregate comes only from the name written in
		/// Format. In Syncfusion, SummaryType decides which aggregate values Format may name.
		/// </summary>
		public SummaryType SummaryType { get; set; }
	}

	public class GridTableSummaryRow
	{
		public string Title { get; set; }
		/// <summary>
		/// Ignored by the stub, which always shows the formatted Title as one label spanning the
		/// row. With this false, Syncfusion places each summary column's value under its own
		/// column.
		/// </summary>
		public bool ShowSummaryInRow { get; set; }
		public Position Position { get; set; } = Position.Top;
		public ObservableCollection<GridSummaryColumn> SummaryColumns { get; } = new ObservableCollection<GridSummaryColumn>();
	}
	#endregion

	#region Style
	/// <summary>
	/// The grid's colours; a derived style overrides the getters.
	/// </summary>
	public class DataGridStyle
	{
		public virtual Color GetHeaderBackgroundColor()
		{
			return Color.FromHex("#F0F0F0");
		}

		public virtual Color GetHeaderForegroundColor()
		{
			return Color.Black;
		}

		public virtual Color GetRecordBackgroundColor()
		{
			return Color.White;
		}

		public virtual Color GetRecordForegroundColor()
		{
			return Color.Black;
		}

		public virtual Color GetAlternatingRowBackgroundColor()
		{
			return GetRecordBackgroundColor();
		}

		public virtual Color GetSelectionBackgroundColor()
		{
			return Color.FromHex("#E4E4E4");
		}

		public virtual Color GetSelectionForegroundColor()
		{
			return Color.Black;
		}
	}

	public class DataGridStyleInfo
	{
		public Color BackgroundColor { get; set; }
		public Color ForegroundColor { get; set; }
	}
	#endregion

	#region Event args
	public class GridTappedEventArgs : EventArgs
	{
		public object RowData { get; internal set; }
		public RowColumnIndex RowColumnIndex { get; internal set; }
	}

	public class GridDoubleTappedEventArgs : EventArgs
	{
		public object RowData { get; internal set; }
		public RowColumnIndex RowColumnIndex { get; internal set; }
	}

	public class SwipeStartedEventArgs : EventArgs
	{
		public object RowData { get; internal set; }
		public int RowIndex { get; internal set; }
		public SwipeDirection SwipeDirection { get; internal set; }
		public bool Cancel { get; set; }
	}

	public class SwipeEndedEventArgs : EventArgs
	{
		public object RowData { get; internal set; }
		public int RowIndex { get; internal set; }
		public SwipeDirection SwipeDirection { get; internal set; }
		public double SwipeOffset { get; internal set; }
	}

	public class GridSelectionChangedEventArgs : EventArgs
	{
		public IList AddedItems { get; internal set; }
		public IList RemovedItems { get; internal set; }
	}

	/// <summary>
	/// Raised for each row as it is built; a handler that sets Handled gives the row Style's colours.
	/// </summary>
	public class QueryRowStyleEventArgs : EventArgs
	{
		public object RowData { get; internal set; }
		public int RowIndex { get; internal set; }
		public DataGridStyleInfo Style { get; } = new DataGridStyleInfo();
		public bool Handled { get; set; }
	}
	#endregion
}
