using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// The customer customizations order picking tests, named as BasePageModel's IsMelrelin /
    /// IsCyreBex are: the DefaultCustomerCustomization setting holds the customer's name.
    /// </summary>
    public partial class OrderPickingPageModel
    {
        public bool IsMegaMusic => AppSettings.Instance.DefaultCustomerCustomization == "MegaMusic";

        public bool IsFreshline => AppSettings.Instance.DefaultCustomerCustomization == "Freshline";
    }
}
