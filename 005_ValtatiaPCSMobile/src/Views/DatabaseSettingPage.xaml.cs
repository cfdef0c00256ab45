/*
 * Page class deriving from BaseDatabasePage whose only member reads the binding context back as a
 * DatabaseSettingPageModel.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.Common;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DatabaseSettingPage : BaseDatabasePage
    {

        /// <summary>
        /// The cast throws InvalidCastException if BindingContext holds another type, while a null
        /// context yields null.
        /// </summary>
        public DatabaseSettingPageModel ViewModel => (DatabaseSettingPageModel)this.BindingContext;
    }
}
