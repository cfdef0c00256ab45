// Stand-in for Syncfusion's SfTextInputLayout (Syncfusion is not served here): a plain Xamarin.Forms
// layout of the hint above the input view and the helper text below it.
using Xamarin.Forms;

namespace Syncfusion.XForms.TextInputLayout
{
	public enum ContainerType
	{
		Filled,
		Outlined,
		None
	}

	[ContentProperty("InputView")]
	public class SfTextInputLayout : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty InputViewProperty = BindableProperty.Create(nameof(InputView), typeof(View), typeof(SfTextInputLayout), null, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty HintProperty = BindableProperty.Create(nameof(Hint), typeof(string), typeof(SfTextInputLayout), string.Empty, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty HelperTextProperty = BindableProperty.Create(nameof(HelperText), typeof(string), typeof(SfTextInputLayout), string.Empty, propertyChanged: OnLayoutChanged);
		public static readonly BindableProperty ShowHintProperty = BindableProperty.Create(nameof(ShowHint), typeof(bool), typeof(SfTextInputLayout), true, propertyChanged: OnLayoutChanged);
		/// <summary>
		/// ContainerType has no change handler and is never read in this stub, so every value gives
		/// the same plain stack. Syncfusion's SfTextInputLayout draws a filled or outlined
		/// container around the input.
		/// </summary>
		public static readonly BindableProperty ContainerTypeProperty = BindableProperty.Create(nameof(ContainerType), typeof(ContainerType), typeof(SfTextInputLayout), ContainerType.Filled);
		/// <summary>
		/// IsHintAlwaysFloated is stored but ignored: the hint here is always a fixed small label
		/// above the input. Syncfusion floats the hint over the input and moves it up on focus or
		/// text.
		/// </summary>
		public static readonly BindableProperty IsHintAlwaysFloatedProperty = BindableProperty.Create(nameof(IsHintAlwaysFloated), typeof(bool), typeof(SfTextInputLayout), false);
		#endregion

		#region Fields
		private readonly Label m_lblHint = new Label { FontSize = 12 };
		private readonly Label m_lblHelper = new Label { FontSize = 11 };
		private readonly StackLayout m_stlLayout = new StackLayout { Spacing = 2 };
		#endregion

		public SfTextInputLayout()
		{
			Content = m_stlLayout;
			Rebuild();
		}

		#region Properties
		public View InputView
		{
			get { return (View)GetValue(InputViewProperty); }
			set { SetValue(InputViewProperty, value); }
		}

		public string Hint
		{
			get { return (string)GetValue(HintProperty); }
			set { SetValue(HintProperty, value); }
		}

		public string HelperText
		{
			get { return (string)GetValue(HelperTextProperty); }
			set { SetValue(HelperTextProperty, value); }
		}

		public bool ShowHint
		{
			get { return (bool)GetValue(ShowHintProperty); }
			set { SetValue(ShowHintProperty, value); }
		}

		public ContainerType ContainerType
		{
			get { return (ContainerType)GetValue(ContainerTypeProperty); }
			set { SetValue(ContainerTypeProperty, value); }
		}

		public bool IsHintAlwaysFloated
		{
			get { return (bool)GetValue(IsHintAlwaysFloatedProperty); }
			set { SetValue(IsHintAlwaysFloatedProperty, value); }
		}
		#endregion

		#region Layout
		private static void OnLayoutChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfTextInputLayout)bindable).Rebuild();
		}

		/// <summary>
		/// Hint (when shown), the input view, then the helper text (when any).
		/// </summary>
		private void Rebuild()
		{
			m_lblHint.Text = Hint;
			m_lblHelper.Text = HelperText;
			m_stlLayout.Children.Clear();
			// When ShowHint is false or the hint is empty, the hint label is left out, and with it
			// its space.
			if (ShowHint && !string.IsNullOrEmpty(Hint))
			{
				m_stlLayout.Children.Add(m_lblHint);
			}
			if (InputView != null)
			{
				m_stlLayout.Children.Add(InputView);
			}
			if (!string.IsNullOrEmpty(HelperText))
			{
				m_stlLayout.Children.Add(m_lblHelper);
			}
		}
		#endregion
	}
}
