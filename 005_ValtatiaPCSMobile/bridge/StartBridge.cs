// Temporary bridge (issue 11) until the start issue (12) writes the two start-side classes that the
// built screens name: DownloadPageModel (pushed by BasePageModel and SettingPageModel) and the
// page Views.Loading.LoadingPage (App.OnStart). Issue 12: delete this file and its
// <Compile Include> in ValtatiaPCSMobile.csproj when those classes exist.
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	public partial class DownloadPageModel : BasePageModel
	{
	}
}

namespace Valtatia.PCS.Mobile.Views.Loading
{
	public partial class LoadingPage : ContentPage
	{
	}
}
