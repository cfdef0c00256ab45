// Stand-in for Syncfusion's SfPopupLayout / PopupView / PopupStyle (Syncfusion is not served here),
// written from the app's XAML and code: a plain Xamarin.Forms Grid that shows its Content and, while
// IsOpen is true, lays the PopupView over it (header title or template, close button, the body built
// from ContentTemplate, footer) on a dimmed backdrop. A tap on the backdrop closes the popup unless
// StaysOpen; closing sets IsOpen back to false and raises Closed.
using System;
using Xamarin.Forms;

namespace Syncfusion.XForms.PopupLayout
{
	#region Enums
	public enum AutoSizeMode
	{
		None,
		Height,
		Width,
		Both
	}

	public enum AnimationMode
	{
		Zoom,
		Fade,
		SlideOnLeft,
		SlideOnRight,
		SlideOnTop,
		SlideOnBottom,
		SlideOnSurface,
		None
	}
	#endregion

	/// <summary>
	/// Header colours and font of a PopupView.
	/// </summary>
	public class PopupStyle
	{
		public Color HeaderBackgroundColor { get; set; } = Color.White;
		public Color HeaderTextColor { get; set; } = Color.Black;
		public FontAttributes HeaderFontAttribute { get; set; } = FontAttributes.Bold;
		public TextAlignment HeaderTextAlignment { get; set; } = TextAlignment.Start;
	}

	/// <summary>
	/// The popup's frame; its body is built from ContentTemplate each time it opens and takes the
	/// layout's BindingContext.
	/// </summary>
	public class PopupView : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty HeaderTitleProperty = BindableProperty.Create(nameof(HeaderTitle), typeof(string), typeof(PopupView), string.Empty, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty IsFullScreenProperty = BindableProperty.Create(nameof(IsFullScreen), typeof(bool), typeof(PopupView), false, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty ShowHeaderProperty = BindableProperty.Create(nameof(ShowHeader), typeof(bool), typeof(PopupView), true, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty ShowFooterProperty = BindableProperty.Create(nameof(ShowFooter), typeof(bool), typeof(PopupView), true, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty ShowCloseButtonProperty = BindableProperty.Create(nameof(ShowCloseButton), typeof(bool), typeof(PopupView), false, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty ContentTemplateProperty = BindableProperty.Create(nameof(ContentTemplate), typeof(DataTemplate), typeof(PopupView), null, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty HeaderTemplateProperty = BindableProperty.Create(nameof(HeaderTemplate), typeof(DataTemplate), typeof(PopupView), null, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty FooterTemplateProperty = BindableProperty.Create(nameof(FooterTemplate), typeof(DataTemplate), typeof(PopupView), null, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty HeaderHeightProperty = BindableProperty.Create(nameof(HeaderHeight), typeof(double), typeof(PopupView), -1d, propertyChanged: OnFrameChanged);
		public static readonly BindableProperty FooterHeightProperty = BindableProperty.Create(nameof(FooterHeight), typeof(double), typeof(PopupView), -1d, propertyChanged: OnFrameChanged);
		/// <summary>
		/// Stored but never read in this stub; Syncfusion's popup sizes itself to its content in
		/// height, width or both when this is not None.
		/// </summary>
		public static readonly BindableProperty AutoSizeModeProperty = BindableProperty.Create(nameof(AutoSizeMode), typeof(AutoSizeMode), typeof(PopupView), AutoSizeMode.None);
		/// <summary>
		/// Stored but never read in this stub: the popup shows and hides at once, whereas
		/// Syncfusion's popup animates opening and closing, zooming by default.
		/// </summary>
		public static readonly BindableProperty AnimationModeProperty = BindableProperty.Create(nameof(AnimationMode), typeof(AnimationMode), typeof(PopupView), AnimationMode.Zoom);
		#endregion

		#region Fields
		private PopupStyle m_psStyle = new PopupStyle();
		#endregion

		#region Properties
		public string HeaderTitle
		{
			get { return (string)GetValue(HeaderTitleProperty); }
			set { SetValue(HeaderTitleProperty, value); }
		}

		public bool IsFullScreen
		{
			get { return (bool)GetValue(IsFullScreenProperty); }
			set { SetValue(IsFullScreenProperty, value); }
		}

		public bool ShowHeader
		{
			get { return (bool)GetValue(ShowHeaderProperty); }
			set { SetValue(ShowHeaderProperty, value); }
		}

		public bool ShowFooter
		{
			get { return (bool)GetValue(ShowFooterProperty); }
			set { SetValue(ShowFooterProperty, value); }
		}

		public bool ShowCloseButton
		{
			get { return (bool)GetValue(ShowCloseButtonProperty); }
			set { SetValue(ShowCloseButtonProperty, value); }
		}

		public DataTemplate ContentTemplate
		{
			get { return (DataTemplate)GetValue(ContentTemplateProperty); }
			set { SetValue(ContentTemplateProperty, value); }
		}

		public DataTemplate HeaderTemplate
		{
			get { return (DataTemplate)GetValue(HeaderTemplateProperty); }
			set { SetValue(HeaderTemplateProperty, value); }
		}

		public DataTemplate FooterTemplate
		{
			get { return (DataTemplate)GetValue(FooterTemplateProperty); }
			set { SetValue(FooterTemplateProperty, value); }
		}

		public double HeaderHeight
		{
			get { return (double)GetValue(HeaderHeightProperty); }
			set { SetValue(HeaderHeightProperty, value); }
		}

		public double FooterHeight
		{
			get { return (double)GetValue(FooterHeightProperty); }
			set { SetValue(FooterHeightProperty, value); }
		}

		public AutoSizeMode AutoSizeMode
		{
			get { return (AutoSizeMode)GetValue(AutoSizeModeProperty); }
			set { SetValue(AutoSizeModeProperty, value); }
		}

		public AnimationMode AnimationMode
		{
			get { return (AnimationMode)GetValue(AnimationModeProperty); }
			set { SetValue(AnimationModeProperty, value); }
		}

		public PopupStyle PopupStyle
		{
			get { return m_psStyle; }
			set { m_psStyle = value ?? new PopupStyle(); }
		}

		/// <summary>
		/// The layout this view belongs to (the close and OK buttons close it).
		/// </summary>
		internal SfPopupLayout Owner { get; set; }
		#endregion

		#region Building
		private static void OnFrameChanged(BindableObject bindable, object oldValue, object newValue)
		{
			PopupView pvView = (PopupView)bindable;
			if (pvView.Owner != null && pvView.Owner.IsOpen)
			{
				pvView.BuildFrame();
			}
		}

		private static View FromTemplate(DataTemplate dtTemplate)
		{
			object objContent = dtTemplate.CreateContent();
			return objContent as View ?? (objContent as ViewCell)?.View;
		}

		/// <summary>
		/// Header (template, or title with close button), body from ContentTemplate, footer
		/// (template, or an OK button that closes the popup).
		/// </summary>
		internal void BuildFrame()
		{
			StackLayout stlFrame = new StackLayout { Spacing = 0, BackgroundColor = BackgroundColor == Color.Default ? Color.White : BackgroundColor };

			if (ShowHeader)
			{
				View vwHeader;
				if (HeaderTemplate != null)
				{
					vwHeader = FromTemplate(HeaderTemplate);
				}
				else
				{
					Grid grdHeader = new Grid { BackgroundColor = PopupStyle.HeaderBackgroundColor, Padding = new Thickness(10, 5) };
					grdHeader.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
					grdHeader.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
					grdHeader.Children.Add(new Label
					{
						Text = HeaderTitle,
						TextColor = PopupStyle.HeaderTextColor,
						FontAttributes = PopupStyle.HeaderFontAttribute,
						HorizontalTextAlignment = PopupStyle.HeaderTextAlignment,
						VerticalTextAlignment = TextAlignment.Center
					}, 0, 0);
					if (ShowCloseButton)
					{
						Button btnClose = new Button { Text = "X", BackgroundColor = Color.Transparent, TextColor = PopupStyle.HeaderTextColor };
						btnClose.Clicked += (sender, e) => Owner?.Close();
						grdHeader.Children.Add(btnClose, 1, 0);
					}
					vwHeader = grdHeader;
				}
				if (vwHeader != null)
				{
					if (HeaderHeight >= 0)
					{
						vwHeader.HeightRequest = HeaderHeight;
						vwHeader.IsVisible = HeaderHeight > 0;
					}
					stlFrame.Children.Add(vwHeader);
				}
			}

			if (ContentTemplate != null)
			{
				View vwBody = FromTemplate(ContentTemplate);
				if (vwBody != null)
				{
					vwBody.VerticalOptions = LayoutOptions.FillAndExpand;
					stlFrame.Children.Add(vwBody);
				}
			}

			if (ShowFooter)
			{
				View vwFooter;
				if (FooterTemplate != null)
				{
					vwFooter = FromTemplate(FooterTemplate);
				}
				else
				{
					Button btnOk = new Button { Text = "OK", HorizontalOptions = LayoutOptions.End };
					btnOk.Clicked += (sender, e) => Owner?.Close();
					vwFooter = btnOk;
				}
				if (vwFooter != null)
				{
					if (FooterHeight >= 0)
					{
						vwFooter.HeightRequest = FooterHeight;
						vwFooter.IsVisible = FooterHeight > 0;
					}
					stlFrame.Children.Add(vwFooter);
				}
			}
			Content = stlFrame;
		}
		#endregion
	}

	[ContentProperty("Content")]
	public class SfPopupLayout : Grid
	{
		#region Bindable properties
		public static readonly BindableProperty ContentProperty = BindableProperty.Create(nameof(Content), typeof(View), typeof(SfPopupLayout), null, propertyChanged: OnContentChanged);
		public static readonly BindableProperty PopupViewProperty = BindableProperty.Create(nameof(PopupView), typeof(PopupView), typeof(SfPopupLayout), null, propertyChanged: OnPopupViewChanged);
		public static readonly BindableProperty IsOpenProperty = BindableProperty.Create(nameof(IsOpen), typeof(bool), typeof(SfPopupLayout), false, BindingMode.TwoWay, propertyChanged: OnIsOpenChanged);
		public static readonly BindableProperty StaysOpenProperty = BindableProperty.Create(nameof(StaysOpen), typeof(bool), typeof(SfPopupLayout), false);
		#endregion

		#region Fields
		private readonly Grid m_grdOverlay = new Grid { IsVisible = false };
		private readonly BoxView m_bxvBackdrop = new BoxView { Color = Color.FromRgba(0, 0, 0, 0.4) };
		#endregion

		#region Events
		public event EventHandler Closed;
		#endregion

		#region Constructor
		public SfPopupLayout()
		{
			TapGestureRecognizer tgrBackdrop = new TapGestureRecognizer();
			tgrBackdrop.Tapped += (sender, e) =>
			{
				if (!StaysOpen)
				{
					Close();
				}
			};
			m_bxvBackdrop.GestureRecognizers.Add(tgrBackdrop);
			m_grdOverlay.Children.Add(m_bxvBackdrop);
			Children.Add(m_grdOverlay);
			PopupView = new PopupView();
		}
		#endregion

		#region Properties
		public View Content
		{
			get { return (View)GetValue(ContentProperty); }
			set { SetValue(ContentProperty, value); }
		}

		public PopupView PopupView
		{
			get { return (PopupView)GetValue(PopupViewProperty); }
			set { SetValue(PopupViewProperty, value); }
		}

		public bool IsOpen
		{
			get { return (bool)GetValue(IsOpenProperty); }
			set { SetValue(IsOpenProperty, value); }
		}

		public bool StaysOpen
		{
			get { return (bool)GetValue(StaysOpenProperty); }
			set { SetValue(StaysOpenProperty, value); }
		}
		#endregion

		#region Methods
		private static void OnContentChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfPopupLayout splLayout = (SfPopupLayout)bindable;
			if (oldValue is View vwOld)
			{
				splLayout.Children.Remove(vwOld);
			}
			if (newValue is View vwNew)
			{
				splLayout.Children.Insert(0, vwNew);
			}
		}

		private static void OnPopupViewChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfPopupLayout splLayout = (SfPopupLayout)bindable;
			if (oldValue is PopupView pvOld)
			{
				splLayout.m_grdOverlay.Children.Remove(pvOld);
				pvOld.Owner = null;
			}
			if (newValue is PopupView pvNew)
			{
				pvNew.Owner = splLayout;
				splLayout.m_grdOverlay.Children.Add(pvNew);
				if (splLayout.IsOpen)
				{
					pvNew.BuildFrame();
				}
			}
		}

		/// <summary>
		/// Opening builds the popup's frame and lays it over the content; closing hides it and
		/// raises Closed.
		/// </summary>
		private static void OnIsOpenChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfPopupLayout splLayout = (SfPopupLayout)bindable;
			if ((bool)newValue)
			{
				PopupView pvView = splLayout.PopupView;
				if (pvView != null)
				{
					if (pvView.IsFullScreen)
					{
						pvView.HorizontalOptions = LayoutOptions.Fill;
						pvView.VerticalOptions = LayoutOptions.Fill;
					}
					else if (pvView.HorizontalOptions.Alignment == LayoutAlignment.Fill && pvView.VerticalOptions.Alignment == LayoutAlignment.Fill && pvView.WidthRequest < 0)
					{
						pvView.HorizontalOptions = LayoutOptions.Center;
						pvView.VerticalOptions = LayoutOptions.Center;
					}
					pvView.BuildFrame();
				}
				splLayout.RaiseChild(splLayout.m_grdOverlay);
				splLayout.m_grdOverlay.IsVisible = true;
			}
			else
			{
				splLayout.m_grdOverlay.IsVisible = false;
				splLayout.Closed?.Invoke(splLayout, EventArgs.Empty);
			}
		}

		internal void Close()
		{
			IsOpen = false;
		}
		#endregion
	}
}
