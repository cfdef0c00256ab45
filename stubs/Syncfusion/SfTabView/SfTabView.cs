// Stand-in for Syncfusion's SfTabView / SfTabItem (Syncfusion is not served here), written from the
// app's XAML and code (Helpers/TabViewDefiner, MainPage, DatabaseSettingPage): a plain Xamarin.Forms
// tab view, a row of header buttons (one per visible SfTabItem, with its Title) above or below the
// selected item's Content. A tap on a header or a swipe on the content (EnableSwiping) changes
// SelectedIndex, which is bound both ways.
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using Xamarin.Forms;

namespace Syncfusion.XForms.TabView
{
	#region Enums
	public enum TabDisplayMode
	{
		Text,
		Image,
		ImageWithText,
		ImageAndText,
		NoHeader
	}

	public enum OverflowMode
	{
		Scroll,
		DropDown,
		CenterButton
	}

	public enum TabHeaderPosition
	{
		Top,
		Bottom
	}

	public enum SelectionIndicatorPosition
	{
		Top,
		Bottom,
		Fill
	}
	#endregion

	public class SelectionIndicatorSettings
	{
		public Color Color { get; set; } = Color.Default;
		/// <summary>
		/// In this stub nothing reads Position, so the selected header is always marked by a 2-unit
		/// button border in Color. Syncfusion instead draws the indicator at the top or bottom of
		/// the header, or fills it, as chosen.
		/// </summary>
		public SelectionIndicatorPosition Position { get; set; } = SelectionIndicatorPosition.Bottom;
	}

	public class TabItemCollection : ObservableCollection<SfTabItem>
	{
	}

	/// <summary>
	/// One tab: its header Title (and colours) and the Content shown while it is selected; a tab whose
	/// IsVisible is false has no header.
	/// </summary>
	[ContentProperty("Content")]
	public class SfTabItem : View
	{
		public static readonly BindableProperty TitleProperty = BindableProperty.Create(nameof(Title), typeof(string), typeof(SfTabItem), string.Empty);
		public static readonly BindableProperty ContentProperty = BindableProperty.Create(nameof(Content), typeof(View), typeof(SfTabItem), null);
		public static readonly BindableProperty SelectionColorProperty = BindableProperty.Create(nameof(SelectionColor), typeof(Color), typeof(SfTabItem), Color.Default);
		public static readonly BindableProperty TitleFontColorProperty = BindableProperty.Create(nameof(TitleFontColor), typeof(Color), typeof(SfTabItem), Color.Default);
		public static readonly BindableProperty TitleFontSizeProperty = BindableProperty.Create(nameof(TitleFontSize), typeof(double), typeof(SfTabItem), 14d);
		/// <summary>
		/// This stub never reads FontIconFontColor or FontIconFontFamily: Rebuild puts the glyph
		/// into the button text, so it takes the title's font and colour. Syncfusion draws the icon
		/// in this font family and colour.
		/// </summary>
		public static readonly BindableProperty FontIconFontColorProperty = BindableProperty.Create(nameof(FontIconFontColor), typeof(Color), typeof(SfTabItem), Color.Default);
		public static readonly BindableProperty FontIconFontFamilyProperty = BindableProperty.Create(nameof(FontIconFontFamily), typeof(string), typeof(SfTabItem), null);
		public static readonly BindableProperty IconFontProperty = BindableProperty.Create(nameof(IconFont), typeof(string), typeof(SfTabItem), null);

		public string Title
		{
			get { return (string)GetValue(TitleProperty); }
			set { SetValue(TitleProperty, value); }
		}

		public View Content
		{
			get { return (View)GetValue(ContentProperty); }
			set { SetValue(ContentProperty, value); }
		}

		public Color SelectionColor
		{
			get { return (Color)GetValue(SelectionColorProperty); }
			set { SetValue(SelectionColorProperty, value); }
		}

		public Color TitleFontColor
		{
			get { return (Color)GetValue(TitleFontColorProperty); }
			set { SetValue(TitleFontColorProperty, value); }
		}

		public double TitleFontSize
		{
			get { return (double)GetValue(TitleFontSizeProperty); }
			set { SetValue(TitleFontSizeProperty, value); }
		}

		public Color FontIconFontColor
		{
			get { return (Color)GetValue(FontIconFontColorProperty); }
			set { SetValue(FontIconFontColorProperty, value); }
		}

		public string FontIconFontFamily
		{
			get { return (string)GetValue(FontIconFontFamilyProperty); }
			set { SetValue(FontIconFontFamilyProperty, value); }
		}

		/// <summary>
		/// The header's icon glyph (shown before the title).
		/// </summary>
		public string IconFont
		{
			get { return (string)GetValue(IconFontProperty); }
			set { SetValue(IconFontProperty, value); }
		}
	}

	[ContentProperty("Items")]
	public class SfTabView : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty SelectedIndexProperty = BindableProperty.Create(nameof(SelectedIndex), typeof(int), typeof(SfTabView), 0, BindingMode.TwoWay, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty DisplayModeProperty = BindableProperty.Create(nameof(DisplayMode), typeof(TabDisplayMode), typeof(SfTabView), TabDisplayMode.Text, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty EnableSwipingProperty = BindableProperty.Create(nameof(EnableSwiping), typeof(bool), typeof(SfTabView), true);
		/// <summary>
		/// This stub only stores OverflowMode. Headers that don't fit are neither scrolled nor
		/// moved into a drop-down as in Syncfusion; they just share the width equally.
		/// </summary>
		public static readonly BindableProperty OverflowModeProperty = BindableProperty.Create(nameof(OverflowMode), typeof(OverflowMode), typeof(SfTabView), OverflowMode.Scroll);
		public static readonly BindableProperty TabHeaderPositionProperty = BindableProperty.Create(nameof(TabHeaderPosition), typeof(TabHeaderPosition), typeof(SfTabView), TabHeaderPosition.Top, propertyChanged: OnLayoutChanged);
		/// <summary>
		/// Rebuild never reads VisibleHeaderCount and gives every visible item an equal star
		/// column. In Syncfusion it sets how many headers are shown at once, with the rest reached
		/// through the overflow mode.
		/// </summary>
		public static readonly BindableProperty VisibleHeaderCountProperty = BindableProperty.Create(nameof(VisibleHeaderCount), typeof(int), typeof(SfTabView), -1, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty TabHeaderBackgroundColorProperty = BindableProperty.Create(nameof(TabHeaderBackgroundColor), typeof(Color), typeof(SfTabView), Color.Default, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty TabHeightProperty = BindableProperty.Create(nameof(TabHeight), typeof(double), typeof(SfTabView), 48d, propertyChanged: OnLayoutChanged);
		#endregion

		#region Fields
		private readonly TabItemCollection m_ticItems = new TabItemCollection();
		private readonly Grid m_grdHeader = new Grid { ColumnSpacing = 0 };
		private readonly ContentView m_cvContent = new ContentView { VerticalOptions = LayoutOptions.FillAndExpand };
		private SelectionIndicatorSettings m_sisIndicator = new SelectionIndicatorSettings();
		private readonly StackLayout m_stlLayout = new StackLayout { Spacing = 0 };
		#endregion

		#region Constructor
		public SfTabView()
		{
			m_ticItems.CollectionChanged += Items_CollectionChanged;
			SwipeGestureRecognizer sgrLeft = new SwipeGestureRecognizer { Direction = SwipeDirection.Left };
			sgrLeft.Swiped += (sender, e) => SwipeTo(+1);
			SwipeGestureRecognizer sgrRight = new SwipeGestureRecognizer { Direction = SwipeDirection.Right };
			sgrRight.Swiped += (sender, e) => SwipeTo(-1);
			m_cvContent.GestureRecognizers.Add(sgrLeft);
			m_cvContent.GestureRecognizers.Add(sgrRight);
			Content = m_stlLayout;
			Rebuild();
		}
		#endregion

		#region Properties
		public TabItemCollection Items
		{
			get { return m_ticItems; }
		}

		public int SelectedIndex
		{
			get { return (int)GetValue(SelectedIndexProperty); }
			set { SetValue(SelectedIndexProperty, value); }
		}

		public TabDisplayMode DisplayMode
		{
			get { return (TabDisplayMode)GetValue(DisplayModeProperty); }
			set { SetValue(DisplayModeProperty, value); }
		}

		public bool EnableSwiping
		{
			get { return (bool)GetValue(EnableSwipingProperty); }
			set { SetValue(EnableSwipingProperty, value); }
		}

		public OverflowMode OverflowMode
		{
			get { return (OverflowMode)GetValue(OverflowModeProperty); }
			set { SetValue(OverflowModeProperty, value); }
		}

		public TabHeaderPosition TabHeaderPosition
		{
			get { return (TabHeaderPosition)GetValue(TabHeaderPositionProperty); }
			set { SetValue(TabHeaderPositionProperty, value); }
		}

		public int VisibleHeaderCount
		{
			get { return (int)GetValue(VisibleHeaderCountProperty); }
			set { SetValue(VisibleHeaderCountProperty, value); }
		}

		public Color TabHeaderBackgroundColor
		{
			get { return (Color)GetValue(TabHeaderBackgroundColorProperty); }
			set { SetValue(TabHeaderBackgroundColorProperty, value); }
		}

		public double TabHeight
		{
			get { return (double)GetValue(TabHeightProperty); }
			set { SetValue(TabHeightProperty, value); }
		}

		public SelectionIndicatorSettings SelectionIndicatorSettings
		{
			get { return m_sisIndicator; }
			set
			{
				m_sisIndicator = value ?? new SelectionIndicatorSettings();
				Rebuild();
			}
		}
		#endregion

		#region Building
		private static void OnLayoutChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfTabView)bindable).Rebuild();
		}

		private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			foreach (SfTabItem stiItem in m_ticItems)
			{
				SetInheritedBindingContext(stiItem, BindingContext);
				stiItem.PropertyChanged -= Item_PropertyChanged;
				stiItem.PropertyChanged += Item_PropertyChanged;
			}
			Rebuild();
		}

		private void Item_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if (e.PropertyName == SfTabItem.TitleProperty.PropertyName || e.PropertyName == IsVisibleProperty.PropertyName
				|| e.PropertyName == SfTabItem.ContentProperty.PropertyName || e.PropertyName == SfTabItem.IconFontProperty.PropertyName)
			{
				Rebuild();
			}
		}

		protected override void OnBindingContextChanged()
		{
			base.OnBindingContextChanged();
			foreach (SfTabItem stiItem in m_ticItems)
			{
				SetInheritedBindingContext(stiItem, BindingContext);
			}
		}

		/// <summary>
		/// Header buttons for the visible tabs (the selected one marked with its SelectionColor and the
		/// indicator colour), and the selected tab's content.
		/// </summary>
		private void Rebuild()
		{
			m_grdHeader.Children.Clear();
			m_grdHeader.ColumnDefinitions.Clear();
			m_grdHeader.BackgroundColor = TabHeaderBackgroundColor;
			m_grdHeader.HeightRequest = TabHeight;
			m_grdHeader.IsVisible = DisplayMode != TabDisplayMode.NoHeader;

			int intColumn = 0;
			for (int intIndex = 0; intIndex < m_ticItems.Count; intIndex++)
			{
				SfTabItem stiItem = m_ticItems[intIndex];
				if (!stiItem.IsVisible)
				{
					continue;
				}
				bool blnSelected = intIndex == SelectedIndex;
				string strText = stiItem.Title;
				if (DisplayMode != TabDisplayMode.Text && !string.IsNullOrEmpty(stiItem.IconFont))
				{
					strText = DisplayMode == TabDisplayMode.Image ? stiItem.IconFont : stiItem.IconFont + " " + stiItem.Title;
				}
				Button btnHeader = new Button
				{
					Text = strText,
					FontSize = stiItem.TitleFontSize,
					TextColor = blnSelected && stiItem.SelectionColor != Color.Default ? stiItem.SelectionColor : stiItem.TitleFontColor,
					BackgroundColor = Color.Transparent,
					BorderColor = blnSelected ? SelectionIndicatorSettings.Color : Color.Transparent,
					BorderWidth = blnSelected ? 2 : 0
				};
				int intTab = intIndex;
				btnHeader.Clicked += (sender, e) => SelectedIndex = intTab;
				m_grdHeader.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
				m_grdHeader.Children.Add(btnHeader, intColumn++, 0);
			}

			SfTabItem stiSelected = SelectedIndex >= 0 && SelectedIndex < m_ticItems.Count ? m_ticItems[SelectedIndex] : null;
			m_cvContent.Content = stiSelected?.Content;

			m_stlLayout.Children.Clear();
			if (TabHeaderPosition == TabHeaderPosition.Top)
			{
				m_stlLayout.Children.Add(m_grdHeader);
				m_stlLayout.Children.Add(m_cvContent);
			}
			else
			{
				m_stlLayout.Children.Add(m_cvContent);
				m_stlLayout.Children.Add(m_grdHeader);
			}
		}

		/// <summary>
		/// Moves the selection to the next / previous visible tab.
		/// </summary>
		private void SwipeTo(int intStep)
		{
			if (!EnableSwiping)
			{
				return;
			}
			for (int intIndex = SelectedIndex + intStep; intIndex >= 0 && intIndex < m_ticItems.Count; intIndex += intStep)
			{
				if (m_ticItems[intIndex].IsVisible)
				{
					SelectedIndex = intIndex;
					return;
				}
			}
		}
		#endregion
	}
}
