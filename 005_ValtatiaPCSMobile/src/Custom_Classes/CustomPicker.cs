using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// The app's picker (008's CustomPickerRenderer keeps the soft keyboard away from it on device).
	/// </summary>
	public class CustomPicker : Picker
	{
	}

	/// <summary>
	/// The second picker look (008's CustomPickerRenderer2: default background, no keyboard).
	/// </summary>
	public class CustomPicker2 : Picker
	{
	}

	/// <summary>
	/// The app's date picker (008's CustomDatePickerRenderer draws it on device).
	/// </summary>
	public class CustomDatePicker : DatePicker
	{
	}
}
