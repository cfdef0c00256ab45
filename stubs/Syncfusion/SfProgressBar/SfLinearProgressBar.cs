// Stand-in for Syncfusion's SfLinearProgressBar (Syncfusion is not served here), written from the app's
// XAML: a plain Xamarin.Forms ProgressBar showing Progress between Minimum and Maximum.
using Xamarin.Forms;

namespace Syncfusion.XForms.ProgressBar
{
	public class SfLinearProgressBar : ContentView
	{
		public static readonly BindableProperty ProgressProperty = BindableProperty.Create(nameof(Progress), typeof(double), typeof(SfLinearProgressBar), 0d, propertyChanged: OnValueChanged);
		public static readonly BindableProperty MinimumProperty = BindableProperty.Create(nameof(Minimum), typeof(double), typeof(SfLinearProgressBar), 0d, propertyChanged: OnValueChanged);
		public static readonly BindableProperty MaximumProperty = BindableProperty.Create(nameof(Maximum), typeof(double), typeof(SfLinearProgressBar), 100d, propertyChanged: OnValueChanged);

		private readonly Xamarin.Forms.ProgressBar m_pgbBar = new Xamarin.Forms.ProgressBar();

		public SfLinearProgressBar()
		{
			Content = m_pgbBar;
		}

		public double Progress
		{
			get { return (double)GetValue(ProgressProperty); }
			set { SetValue(ProgressProperty, value); }
		}

		public double Minimum
		{
			get { return (double)GetValue(MinimumProperty); }
			set { SetValue(MinimumProperty, value); }
		}

		public double Maximum
		{
			get { return (double)GetValue(MaximumProperty); }
			set { SetValue(MaximumProperty, value); }
		}

		/// <summary>
		/// The bar's fraction (0..1) of the way from Minimum to Maximum.
		/// </summary>
		private static void OnValueChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfLinearProgressBar slpBar = (SfLinearProgressBar)bindable;
			double dblRange = slpBar.Maximum - slpBar.Minimum;
			slpBar.m_pgbBar.Progress = dblRange <= 0 ? 0 : System.Math.Max(0, System.Math.Min(1, (slpBar.Progress - slpBar.Minimum) / dblRange));
		}
	}
}
