// Stand-in for Syncfusion's SfPopupLayout Android renderer (not served here), written from the Android head's
// MainActivity: SfPopupLayoutRenderer.Init(). The stand-in SfPopupLayout is a plain Xamarin.Forms view, so
// there is no native renderer to register.
namespace Syncfusion.XForms.Android.PopupLayout
{
	public class SfPopupLayoutRenderer
	{
		public static void Init()
		{
		}
	}
}
