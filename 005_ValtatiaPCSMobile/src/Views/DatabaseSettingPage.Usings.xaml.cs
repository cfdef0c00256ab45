using Xamarin.Forms;


namespace Valtatia.PCS.Mobile.Views {
    public partial class DatabaseSettingPage : BaseDatabasePage {
    }
}
