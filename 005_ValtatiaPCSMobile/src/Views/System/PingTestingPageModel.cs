/*
 * Page model with no state or behaviour beyond what BasePageModel supplies.
 */
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views.System
{
    public class PingTestingPageModel : BasePageModel
    {
        public PingTestingPageModel()
        {
        }
    }
}
