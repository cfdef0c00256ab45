// Stand-in for Syncfusion's SfCheckBox (Syncfusion is not served here), written from the app's XAML and
// code: a plain Xamarin.Forms CheckBox with its Text beside it; IsChecked is bound both ways, a tap on
// the text toggles it, and every change raises StateChanged.
using System;
using Xamarin.Forms;

namespace Syncfusion.XForms.Buttons
{
	public class StateChangedEventArgs : EventArgs
	{
		public bool? IsChecked { get; internal set; }
	}

	public class SfCheckBox : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty IsCheckedProperty = BindableProperty.Create(nameof(IsChecked), typeof(bool?), typeof(SfCheckBox), false, BindingMode.TwoWay, propertyChanged: OnIsCheckedChanged);
		public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(SfCheckBox), string.Empty, propertyChanged: OnTextChanged);
		public static readonly BindableProperty TextColorProperty = BindableProperty.Create(nameof(TextColor), typeof(Color), typeof(SfCheckBox), Color.Default, propertyChanged: OnTextChanged);
		public static readonly BindableProperty HorizontalTextAlignmentProperty = BindableProperty.Create(nameof(HorizontalTextAlignment), typeof(TextAlignment), typeof(SfCheckBox), TextAlignment.Start, propertyChanged: OnTextChanged);
		#endregion

		#region Fields
		private readonly CheckBox m_chkBox = new CheckBox { VerticalOptions = LayoutOptions.Center };
		private readonly Label m_lblText = new Label { VerticalTextAlignment = TextAlignment.Center, HorizontalOptions = LayoutOptions.FillAndExpand };
		#endregion

		#region Events
		public event EventHandler<StateChangedEventArgs> StateChanged;
		#endregion

		#region Constructor
		public SfCheckBox()
		{
			m_chkBox.CheckedChanged += (sender, e) => IsChecked = e.Value;
			TapGestureRecognizer tgrText = new TapGestureRecognizer();
			tgrText.Tapped += (sender, e) =>
			{
				if (IsEnabled)
				{
					IsChecked = IsChecked != true;
				}
			};
			m_lblText.GestureRecognizers.Add(tgrText);
			Content = new StackLayout { Orientation = StackOrientation.Horizontal, Children = { m_chkBox, m_lblText } };
		}
		#endregion

		#region Properties
		public bool? IsChecked
		{
			get { return (bool?)GetValue(IsCheckedProperty); }
			set { SetValue(IsCheckedProperty, value); }
		}

		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		public Color TextColor
		{
			get { return (Color)GetValue(TextColorProperty); }
			set { SetValue(TextColorProperty, value); }
		}

		public TextAlignment HorizontalTextAlignment
		{
			get { return (TextAlignment)GetValue(HorizontalTextAlignmentProperty); }
			set { SetValue(HorizontalTextAlignmentProperty, value); }
		}
		#endregion

		#region Methods
		private static void OnIsCheckedChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfCheckBox scbBox = (SfCheckBox)bindable;
			// A null IsChecked shows here as an unchecked box, because only true checks the inner
			// CheckBox. Syncfusion's control has a third, indeterminate state for null, which this
			// stub never draws.
			scbBox.m_chkBox.IsChecked = (bool?)newValue == true;
			scbBox.StateChanged?.Invoke(scbBox, new StateChangedEventArgs { IsChecked = (bool?)newValue });
		}

		private static void OnTextChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfCheckBox scbBox = (SfCheckBox)bindable;
			scbBox.m_lblText.Text = scbBox.Text;
			scbBox.m_lblText.TextColor = scbBox.TextColor;
			scbBox.m_lblText.HorizontalTextAlignment = scbBox.HorizontalTextAlignment;
		}

		protected override void OnPropertyChanged(string propertyName = null)
		{
			base.OnPropertyChanged(propertyName);
			if (propertyName == IsEnabledProperty.PropertyName)
			{
				m_chkBox.IsEnabled = IsEnabled;
			}
		}
		#endregion
	}
}
