using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// An entry whose whole text is selected when it gains focus, so a scanned or typed value
	/// replaces the old one. MakeFocus / MakeUnFocus are one-shot requests from a page model:
	/// setting one moves the focus and resets it to false (008's renderer does the same on device).
	/// </summary>
	public class CustomSelectAllEntry : Entry
	{
		#region Bindable properties
		public static readonly BindableProperty MakeFocusProperty = BindableProperty.Create(nameof(MakeFocus), typeof(bool), typeof(CustomSelectAllEntry), false, BindingMode.TwoWay, propertyChanged: OnMakeFocusChanged);

		public static readonly BindableProperty MakeUnFocusProperty = BindableProperty.Create(nameof(MakeUnFocus), typeof(bool), typeof(CustomSelectAllEntry), false, BindingMode.TwoWay, propertyChanged: OnMakeUnFocusChanged);
		#endregion

		#region Properties
		public bool MakeFocus
		{
			get { return (bool)GetValue(MakeFocusProperty); }
			set { SetValue(MakeFocusProperty, value); }
		}

		public bool MakeUnFocus
		{
			get { return (bool)GetValue(MakeUnFocusProperty); }
			set { SetValue(MakeUnFocusProperty, value); }
		}
		#endregion

		#region Constructors
		public CustomSelectAllEntry()
		{
			Focused += (sender, e) =>
			{
				CursorPosition = 0;
				SelectionLength = Text == null ? 0 : Text.Length;
			};
		}
		#endregion

		#region Methods
		static void OnMakeFocusChanged(BindableObject bindable, object oldValue, object newValue)
		{
			CustomSelectAllEntry entry = (CustomSelectAllEntry)bindable;
			if ((bool)newValue)
			{
				entry.Focus();
				entry.MakeFocus = false;
			}
		}

		static void OnMakeUnFocusChanged(BindableObject bindable, object oldValue, object newValue)
		{
			CustomSelectAllEntry entry = (CustomSelectAllEntry)bindable;
			if ((bool)newValue)
			{
				entry.Unfocus();
				entry.MakeUnFocus = false;
			}
		}
		#endregion
	}
}
