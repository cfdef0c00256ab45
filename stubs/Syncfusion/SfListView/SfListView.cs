// Stand-in for Syncfusion's SfListView (Syncfusion is not served here), written from the app's XAML and
// code: a plain Xamarin.Forms list (a ScrollView over a StackLayout) that builds one view per item of
// ItemsSource from ItemTemplate, under the HeaderTemplate's view. A tap on an item (its
// TapGestureRecognizer) selects it as SelectionMode says, raises ItemTapped and runs TapCommand; a swipe
// (its SwipeGestureRecognizer) shows the swipe template beside the item and raises SwipeStarted /
// SwipeEnded. The list follows the collection's changes.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows.Input;
using Xamarin.Forms;

namespace Syncfusion.ListView.XForms
{
	#region Enums and event args
	public enum AutoFitMode
	{
		None,
		Height,
		DynamicHeight
	}

	public enum SelectionMode
	{
		None,
		Single,
		SingleDeselect,
		Multiple
	}

	/// <summary>
	/// Right: the item was swiped towards the left, showing RightSwipeTemplate on its right side.
	/// </summary>
	public enum SwipeDirection
	{
		Left,
		Right
	}

	public class ItemTappedEventArgs : EventArgs
	{
		public ItemTappedEventArgs(object objItemData)
		{
			ItemData = objItemData;
		}

		public object ItemData { get; private set; }
	}

	public class SwipeStartedEventArgs : EventArgs
	{
		public object ItemData { get; internal set; }
		public int ItemIndex { get; internal set; }
		public SwipeDirection Direction { get; internal set; }
		public bool Cancel { get; set; }
	}

	public class SwipeEndedEventArgs : EventArgs
	{
		public object ItemData { get; internal set; }
		public int ItemIndex { get; internal set; }
		public SwipeDirection Direction { get; internal set; }
		public double SwipeOffset { get; set; }
	}

	public class ListViewLoadedEventArgs : EventArgs
	{
	}

	/// <summary>
	/// Scrolls the list to an item.
	/// </summary>
	public class LayoutBase
	{
		private readonly SfListView m_slvListView;

		internal LayoutBase(SfListView slvListView)
		{
			m_slvListView = slvListView;
		}

		public void ScrollToRowIndex(int rowIndex, bool disableAnimation = false)
		{
			m_slvListView.ScrollToItemIndex(rowIndex, !disableAnimation);
		}
	}
	#endregion

	/// <summary>
	/// Each displayed item gets its own row view inside one ScrollView, and the whole list is
	/// rebuilt on every source, template or layout change, whereas Syncfusion's SfListView
	/// virtualizes its rows and reuses item views as it scrolls.
	/// </summary>
	public class SfListView : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(IEnumerable), typeof(SfListView), null, propertyChanged: OnItemsSourceChanged);
		public static readonly BindableProperty ItemTemplateProperty = BindableProperty.Create(nameof(ItemTemplate), typeof(DataTemplate), typeof(SfListView), null, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty HeaderTemplateProperty = BindableProperty.Create(nameof(HeaderTemplate), typeof(DataTemplate), typeof(SfListView), null, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty RightSwipeTemplateProperty = BindableProperty.Create(nameof(RightSwipeTemplate), typeof(DataTemplate), typeof(SfListView), null);
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(SfListView), null, BindingMode.TwoWay, propertyChanged: OnSelectionChanged);
		public static readonly BindableProperty SelectionModeProperty = BindableProperty.Create(nameof(SelectionMode), typeof(SelectionMode), typeof(SfListView), SelectionMode.Single);
		public static readonly BindableProperty SelectionBackgroundColorProperty = BindableProperty.Create(nameof(SelectionBackgroundColor), typeof(Color), typeof(SfListView), Color.FromHex("#E4E4E4"), propertyChanged: OnSelectionChanged);
		public static readonly BindableProperty AutoFitModeProperty = BindableProperty.Create(nameof(AutoFitMode), typeof(AutoFitMode), typeof(SfListView), AutoFitMode.None, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty ItemSizeProperty = BindableProperty.Create(nameof(ItemSize), typeof(double), typeof(SfListView), 40d, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty ItemHeightProperty = BindableProperty.Create(nameof(ItemHeight), typeof(double), typeof(SfListView), -1d, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty ItemSpacingProperty = BindableProperty.Create(nameof(ItemSpacing), typeof(Thickness), typeof(SfListView), new Thickness(0), propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty HeaderSizeProperty = BindableProperty.Create(nameof(HeaderSize), typeof(double), typeof(SfListView), -1d, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty FooterSizeProperty = BindableProperty.Create(nameof(FooterSize), typeof(double), typeof(SfListView), -1d);
		public static readonly BindableProperty AllowSwipingProperty = BindableProperty.Create(nameof(AllowSwiping), typeof(bool), typeof(SfListView), false);
		public static readonly BindableProperty SwipeOffsetProperty = BindableProperty.Create(nameof(SwipeOffset), typeof(double), typeof(SfListView), 100d);
		public static readonly BindableProperty SwipeThresholdProperty = BindableProperty.Create(nameof(SwipeThreshold), typeof(double), typeof(SfListView), 0d);
		public static readonly BindableProperty TapCommandProperty = BindableProperty.Create(nameof(TapCommand), typeof(ICommand), typeof(SfListView), null);
		public static readonly BindableProperty IsScrollBarVisibleProperty = BindableProperty.Create(nameof(IsScrollBarVisible), typeof(bool), typeof(SfListView), true);
		#endregion

		#region Fields
		private readonly StackLayout m_stlItems = new StackLayout { Spacing = 0 };
		private readonly ScrollView m_svScroll = new ScrollView();
		private readonly Syncfusion.DataSource.DataSource m_dsDataSource = new Syncfusion.DataSource.DataSource();
		private readonly ObservableCollection<object> m_ocoSelectedItems = new ObservableCollection<object>();
		private readonly LayoutBase m_lbLayoutManager;
		private INotifyCollectionChanged m_nccSource;
		private Grid m_grdSwipedRow;
		private bool m_blnLoaded;
		private int m_intHeaderCount;
		#endregion

		#region Events
		public event EventHandler<ItemTappedEventArgs> ItemTapped;
		public event EventHandler<SwipeStartedEventArgs> SwipeStarted;
		public event EventHandler<SwipeEndedEventArgs> SwipeEnded;
		public event EventHandler<ListViewLoadedEventArgs> Loaded;
		#endregion

		#region Constructor
		public SfListView()
		{
			m_lbLayoutManager = new LayoutBase(this);
			m_svScroll.Content = m_stlItems;
			Content = m_svScroll;
			m_dsDataSource.DisplayItemsChanged += (sender, e) => Rebuild();
		}
		#endregion

		#region Properties
		public IEnumerable ItemsSource
		{
			get { return (IEnumerable)GetValue(ItemsSourceProperty); }
			set { SetValue(ItemsSourceProperty, value); }
		}

		public DataTemplate ItemTemplate
		{
			get { return (DataTemplate)GetValue(ItemTemplateProperty); }
			set { SetValue(ItemTemplateProperty, value); }
		}

		public DataTemplate HeaderTemplate
		{
			get { return (DataTemplate)GetValue(HeaderTemplateProperty); }
			set { SetValue(HeaderTemplateProperty, value); }
		}

		public DataTemplate RightSwipeTemplate
		{
			get { return (DataTemplate)GetValue(RightSwipeTemplateProperty); }
			set { SetValue(RightSwipeTemplateProperty, value); }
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

		public Color SelectionBackgroundColor
		{
			get { return (Color)GetValue(SelectionBackgroundColorProperty); }
			set { SetValue(SelectionBackgroundColorProperty, value); }
		}

		public AutoFitMode AutoFitMode
		{
			get { return (AutoFitMode)GetValue(AutoFitModeProperty); }
			set { SetValue(AutoFitModeProperty, value); }
		}

		public double ItemSize
		{
			get { return (double)GetValue(ItemSizeProperty); }
			set { SetValue(ItemSizeProperty, value); }
		}

		public double ItemHeight
		{
			get { return (double)GetValue(ItemHeightProperty); }
			set { SetValue(ItemHeightProperty, value); }
		}

		public Thickness ItemSpacing
		{
			get { return (Thickness)GetValue(ItemSpacingProperty); }
			set { SetValue(ItemSpacingProperty, value); }
		}

		public double HeaderSize
		{
			get { return (double)GetValue(HeaderSizeProperty); }
			set { SetValue(HeaderSizeProperty, value); }
		}

		public double FooterSize
		{
			get { return (double)GetValue(FooterSizeProperty); }
			set { SetValue(FooterSizeProperty, value); }
		}

		public bool AllowSwiping
		{
			get { return (bool)GetValue(AllowSwipingProperty); }
			set { SetValue(AllowSwipingProperty, value); }
		}

		public double SwipeOffset
		{
			get { return (double)GetValue(SwipeOffsetProperty); }
			set { SetValue(SwipeOffsetProperty, value); }
		}

		public double SwipeThreshold
		{
			get { return (double)GetValue(SwipeThresholdProperty); }
			set { SetValue(SwipeThresholdProperty, value); }
		}

		public ICommand TapCommand
		{
			get { return (ICommand)GetValue(TapCommandProperty); }
			set { SetValue(TapCommandProperty, value); }
		}

		/// <summary>
		/// Only stored in this stub: the ScrollView's scroll bar is never hidden, whereas
		/// Syncfusion's SfListView hides its scroll bar when this is false.
		/// </summary>
		public bool IsScrollBarVisible
		{
			get { return (bool)GetValue(IsScrollBarVisibleProperty); }
			set { SetValue(IsScrollBarVisibleProperty, value); }
		}

		/// <summary>
		/// The items as the list shows them.
		/// </summary>
		public Syncfusion.DataSource.DataSource DataSource
		{
			get { return m_dsDataSource; }
		}

		public LayoutBase LayoutManager
		{
			get { return m_lbLayoutManager; }
		}
		#endregion

		#region Public methods
		/// <summary>
		/// Hides the swipe template of the swiped item.
		/// </summary>
		public void ResetSwipe(bool animate = true)
		{
			// The animate argument is ignored in this stub and the swipe view is removed at once,
			// whereas Syncfusion's ResetSwipe slides the item back into place when animate is
			// true.
			if (m_grdSwipedRow != null)
			{
				SetSwipeView(m_grdSwipedRow, null);
				m_grdSwipedRow = null;
			}
		}

		/// <summary>
		/// Rebuilds every item view.
		/// </summary>
		public void RefreshView()
		{
			m_dsDataSource.Refresh();
		}
		#endregion

		#region Building the items
		private static void OnItemsSourceChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfListView)bindable).m_dsDataSource.Source = newValue as IEnumerable;
		}

		private static void OnLayoutChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfListView)bindable).Rebuild();
		}

		private static void OnSelectionChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfListView slvList = (SfListView)bindable;
			if (slvList.SelectionMode != SelectionMode.Multiple)
			{
				slvList.m_ocoSelectedItems.Clear();
				if (slvList.SelectedItem != null)
				{
					slvList.m_ocoSelectedItems.Add(slvList.SelectedItem);
				}
			}
			slvList.ShowSelection();
		}

		protected override void OnParentSet()
		{
			base.OnParentSet();
			if (Parent != null && !m_blnLoaded)
			{
				m_blnLoaded = true;
				Loaded?.Invoke(this, new ListViewLoadedEventArgs());
			}
		}

		/// <summary>
		/// Header view, then one row per displayed item: a Grid holding the item's view (and, while
		/// swiped, the swipe template's view).
		/// </summary>
		private void Rebuild()
		{
			m_grdSwipedRow = null;
			m_stlItems.Children.Clear();
			m_intHeaderCount = 0;

			if (HeaderTemplate != null)
			{
				View vwHeader = CreateView(HeaderTemplate, null);
				if (vwHeader != null)
				{
					if (HeaderSize > 0)
					{
						vwHeader.HeightRequest = HeaderSize;
					}
					m_stlItems.Children.Add(vwHeader);
					m_intHeaderCount = 1;
				}
			}

			for (int intIndex = 0; intIndex < m_dsDataSource.DisplayItems.Count; intIndex++)
			{
				m_stlItems.Children.Add(CreateRow(m_dsDataSource.DisplayItems[intIndex]));
			}
			ShowSelection();
		}

		private View CreateRow(object objItem)
		{
			Grid grdRow = new Grid { BindingContext = objItem, Margin = ItemSpacing, ColumnSpacing = 0 };
			grdRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			grdRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

			View vwItem = ItemTemplate != null ? CreateView(ItemTemplate, objItem) : new Label { Text = objItem?.ToString() };
			if (vwItem != null)
			{
				grdRow.Children.Add(vwItem, 0, 0);
			}

			if (AutoFitMode == AutoFitMode.None)
			{
				grdRow.HeightRequest = ItemHeight > 0 ? ItemHeight : ItemSize;
			}

			TapGestureRecognizer tgrTap = new TapGestureRecognizer();
			tgrTap.Tapped += (sender, e) => OnItemTapped(objItem);
			grdRow.GestureRecognizers.Add(tgrTap);

			SwipeGestureRecognizer sgrLeft = new SwipeGestureRecognizer { Direction = Xamarin.Forms.SwipeDirection.Left };
			sgrLeft.Swiped += (sender, e) => OnItemSwiped(grdRow, objItem, SwipeDirection.Right);
			grdRow.GestureRecognizers.Add(sgrLeft);
			SwipeGestureRecognizer sgrRight = new SwipeGestureRecognizer { Direction = Xamarin.Forms.SwipeDirection.Right };
			sgrRight.Swiped += (sender, e) => OnItemSwiped(grdRow, objItem, SwipeDirection.Left);
			grdRow.GestureRecognizers.Add(sgrRight);
			return grdRow;
		}

		/// <summary>
		/// The template's view for the item (a ViewCell gives its View); a template selector picks the
		/// template first.
		/// </summary>
		private View CreateView(DataTemplate dtTemplate, object objItem)
		{
			DataTemplateSelector dtsSelector = dtTemplate as DataTemplateSelector;
			if (dtsSelector != null)
			{
				dtTemplate = dtsSelector.SelectTemplate(objItem, this);
			}
			object objContent = dtTemplate.CreateContent();
			View vwView = objContent as View ?? (objContent as ViewCell)?.View;
			if (vwView != null && objItem != null)
			{
				vwView.BindingContext = objItem;
			}
			return vwView;
		}

		private void ShowSelection()
		{
			foreach (View vwRow in m_stlItems.Children)
			{
				if (vwRow is Grid grdRow && grdRow.GestureRecognizers.Count > 0)
				{
					grdRow.BackgroundColor = m_ocoSelectedItems.Contains(grdRow.BindingContext) ? SelectionBackgroundColor : Color.Default;
				}
			}
		}

		internal void ScrollToItemIndex(int intIndex, bool blnAnimate)
		{
			int intChild = intIndex + m_intHeaderCount;
			if (intChild >= 0 && intChild < m_stlItems.Children.Count)
			{
				m_svScroll.ScrollToAsync(m_stlItems.Children[intChild], ScrollToPosition.MakeVisible, blnAnimate);
			}
		}
		#endregion

		#region Taps and swipes
		/// <summary>
		/// Selects the item as SelectionMode says, then raises ItemTapped and runs TapCommand with the
		/// same event args.
		/// </summary>
		private void OnItemTapped(object objItem)
		{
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
					ShowSelection();
					break;
			}

			ItemTappedEventArgs itaArgs = new ItemTappedEventArgs(objItem);
			ItemTapped?.Invoke(this, itaArgs);
			if (TapCommand != null && TapCommand.CanExecute(itaArgs))
			{
				TapCommand.Execute(itaArgs);
			}
		}

		/// <summary>
		/// Shows the swipe template beside the item (only one item stays swiped) and raises
		/// SwipeStarted, then SwipeEnded unless the start was cancelled.
		/// </summary>
		private void OnItemSwiped(Grid grdRow, object objItem, SwipeDirection sdDirection)
		{
			if (!AllowSwiping)
			{
				return;
			}
			int intIndex = m_dsDataSource.DisplayItems.IndexOf(objItem);
			SwipeStartedEventArgs ssaStarted = new SwipeStartedEventArgs { ItemData = objItem, ItemIndex = intIndex, Direction = sdDirection };
			SwipeStarted?.Invoke(this, ssaStarted);
			if (ssaStarted.Cancel)
			{
				return;
			}

			ResetSwipe(false);
			if (sdDirection == SwipeDirection.Right && RightSwipeTemplate != null)
			{
				View vwSwipe = CreateView(RightSwipeTemplate, objItem);
				if (vwSwipe != null)
				{
					vwSwipe.WidthRequest = SwipeOffset;
					SetSwipeView(grdRow, vwSwipe);
					m_grdSwipedRow = grdRow;
				}
			}
			// SwipeEnded follows SwipeStarted at once here and always reports the SwipeOffset
			// property, because a swipe gesture has no drag phase; in Syncfusion's list the two
			// events come at the start and end of the user's drag.
			SwipeEnded?.Invoke(this, new SwipeEndedEventArgs { ItemData = objItem, ItemIndex = intIndex, Direction = sdDirection, SwipeOffset = SwipeOffset });
		}

		private static void SetSwipeView(Grid grdRow, View vwSwipe)
		{
			for (int intChild = grdRow.Children.Count - 1; intChild >= 0; intChild--)
			{
				if (Grid.GetColumn(grdRow.Children[intChild]) == 1)
				{
					grdRow.Children.RemoveAt(intChild);
				}
			}
			if (vwSwipe != null)
			{
				grdRow.Children.Add(vwSwipe, 1, 0);
			}
		}
		#endregion
	}
}
