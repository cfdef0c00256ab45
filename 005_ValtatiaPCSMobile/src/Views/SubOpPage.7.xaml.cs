using Acr.UserDialogs;
using Valtatia.Barcoding;
using FreshMvvm;
using Syncfusion.XForms.TextInputLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Plugin.SimpleAudioPlayer;
namespace Valtatia.PCS.Mobile.Views
{
	public partial class SubOpPage : BaseScannerPage
	{
	}
}
