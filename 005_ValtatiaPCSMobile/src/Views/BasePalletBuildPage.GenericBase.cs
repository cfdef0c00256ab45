/*
 * Ties the XAML-compiled pallet build page to PalletBuildPageModel through a non-generic base
 * page.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using Acr.UserDialogs;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.Buttons;
using Syncfusion.XForms.TabView;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalletBuildPage : BasePalletBuildPage
    {
    }

    /// <summary>
    /// Fixes BasePage's type argument so PalletBuildPage can derive from it without naming a
    /// generic type.
    /// </summary>
    public class BasePalletBuildPage : BasePage<PalletBuildPageModel>
    {
    }
}
