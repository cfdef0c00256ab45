using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// The entry of the MSA grading and lot screens: their page models find it among the grid's
	/// children by TabIndex and colour it by state (selected, valid, error).
	/// </summary>
	public class CustomEntry : Entry
	{
	}
}
