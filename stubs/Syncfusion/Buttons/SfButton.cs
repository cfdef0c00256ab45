// Stand-in for Syncfusion's SfButton (Syncfusion is not served here), written from the app's XAML and
// code: a plain Xamarin.Forms Button (Text, Command, Clicked, ImageSource...) whose CornerRadius is a
// Thickness as the app sets it, with ShowIcon deciding whether ImageSource is shown.
using Xamarin.Forms;

namespace Syncfusion.XForms.Buttons
{
	public class SfButton : Button
	{
		#region Bindable properties
		public static new readonly BindableProperty CornerRadiusProperty = BindableProperty.Create(nameof(CornerRadius), typeof(Thickness), typeof(SfButton), new Thickness(-1), propertyChanged: OnCornerRadiusChanged);
		public static readonly BindableProperty ShowIconProperty = BindableProperty.Create(nameof(ShowIcon), typeof(bool), typeof(SfButton), false, propertyChanged: OnIconChanged);
		public static new readonly BindableProperty ImageSourceProperty = BindableProperty.Create(nameof(ImageSource), typeof(ImageSource), typeof(SfButton), null, propertyChanged: OnIconChanged);
		#endregion

		#region Properties
		/// <summary>
		/// The button's corner radius (the largest corner is used).
		/// </summary>
		public new Thickness CornerRadius
		{
			get { return (Thickness)GetValue(CornerRadiusProperty); }
			set { SetValue(CornerRadiusProperty, value); }
		}

		public bool ShowIcon
		{
			get { return (bool)GetValue(ShowIconProperty); }
			set { SetValue(ShowIconProperty, value); }
		}

		/// <summary>
		/// The icon, shown on the button while ShowIcon is true.
		/// </summary>
		public new ImageSource ImageSource
		{
			get { return (ImageSource)GetValue(ImageSourceProperty); }
			set { SetValue(ImageSourceProperty, value); }
		}
		#endregion

		#region Methods
		private static void OnCornerRadiusChanged(BindableObject bindable, object oldValue, object newValue)
		{
			Thickness thkRadius = (Thickness)newValue;
			double dblRadius = System.Math.Max(System.Math.Max(thkRadius.Left, thkRadius.Top), System.Math.Max(thkRadius.Right, thkRadius.Bottom));
			((Button)bindable).CornerRadius = (int)dblRadius;
		}

		private static void OnIconChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfButton sbButton = (SfButton)bindable;
			((Button)sbButton).ImageSource = sbButton.ShowIcon ? sbButton.ImageSource : null;
		}
		#endregion
	}
}
