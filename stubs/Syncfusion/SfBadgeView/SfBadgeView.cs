// Stand-in for Syncfusion's SfBadgeView / BadgeSetting (Syncfusion is not served here), written from the
// app's XAML: a plain Xamarin.Forms Grid showing its Content with the BadgeText in a small coloured
// label at the corner BadgeSettings names; no text, no badge.
using Xamarin.Forms;

namespace Syncfusion.XForms.BadgeView
{
	public enum BadgeType
	{
		Dark,
		Error,
		Info,
		Light,
		None,
		Primary,
		Secondary,
		Success,
		Warning
	}

	public enum BadgeAlignment
	{
		Center,
		Start,
		End
	}

	public enum BadgePosition
	{
		TopRight,
		TopLeft,
		BottomLeft,
		BottomRight
	}

	public class BadgeSetting
	{
		public BadgeType BadgeType { get; set; } = BadgeType.Primary;
		public BadgeAlignment BadgeAlignment { get; set; } = BadgeAlignment.Center;
		public BadgePosition BadgePosition { get; set; } = BadgePosition.TopRight;
		public double FontSize { get; set; } = 12;
	}

	[ContentProperty("Content")]
	public class SfBadgeView : Grid
	{
		public static readonly BindableProperty BadgeTextProperty = BindableProperty.Create(nameof(BadgeText), typeof(string), typeof(SfBadgeView), string.Empty, propertyChanged: OnBadgeChanged);
		public static readonly BindableProperty ContentProperty = BindableProperty.Create(nameof(Content), typeof(View), typeof(SfBadgeView), null, propertyChanged: OnContentChanged);

		private readonly Label m_lblBadge = new Label { TextColor = Color.White, Padding = new Thickness(4, 0), IsVisible = false };
		private BadgeSetting m_bsSettings = new BadgeSetting();

		public SfBadgeView()
		{
			Children.Add(m_lblBadge);
			ShowBadge();
		}

		public string BadgeText
		{
			get { return (string)GetValue(BadgeTextProperty); }
			set { SetValue(BadgeTextProperty, value); }
		}

		public View Content
		{
			get { return (View)GetValue(ContentProperty); }
			set { SetValue(ContentProperty, value); }
		}

		public BadgeSetting BadgeSettings
		{
			get { return m_bsSettings; }
			set
			{
				m_bsSettings = value ?? new BadgeSetting();
				ShowBadge();
			}
		}

		private static void OnBadgeChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfBadgeView)bindable).ShowBadge();
		}

		private static void OnContentChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfBadgeView sbvView = (SfBadgeView)bindable;
			if (oldValue is View vwOld)
			{
				sbvView.Children.Remove(vwOld);
			}
			if (newValue is View vwNew)
			{
				sbvView.Children.Insert(0, vwNew);
			}
		}

		private void ShowBadge()
		{
			m_lblBadge.Text = BadgeText;
			m_lblBadge.IsVisible = !string.IsNullOrEmpty(BadgeText);
			m_lblBadge.FontSize = m_bsSettings.FontSize;
			m_lblBadge.BackgroundColor = BadgeColour(m_bsSettings.BadgeType);
			// BadgeAlignment is never read in this stub, so the badge always sits just inside the
			// named corner. In Syncfusion's SfBadgeView, BadgeAlignment sets how the badge is
			// placed against that corner.
			bool blnTop = m_bsSettings.BadgePosition == BadgePosition.TopLeft || m_bsSettings.BadgePosition == BadgePosition.TopRight;
			bool blnLeft = m_bsSettings.BadgePosition == BadgePosition.TopLeft || m_bsSettings.BadgePosition == BadgePosition.BottomLeft;
			m_lblBadge.VerticalOptions = blnTop ? LayoutOptions.Start : LayoutOptions.End;
			m_lblBadge.HorizontalOptions = blnLeft ? LayoutOptions.Start : LayoutOptions.End;
		}

		private static Color BadgeColour(BadgeType btType)
		{
			switch (btType)
			{
				case BadgeType.Success: return Color.Green;
				case BadgeType.Error: return Color.Red;
				case BadgeType.Warning: return Color.Orange;
				case BadgeType.Info: return Color.LightBlue;
				case BadgeType.Dark: return Color.Black;
				case BadgeType.Light: return Color.LightGray;
				case BadgeType.Secondary: return Color.Gray;
				case BadgeType.None: return Color.Transparent;
				default: return Color.Blue;
			}
		}
	}
}
