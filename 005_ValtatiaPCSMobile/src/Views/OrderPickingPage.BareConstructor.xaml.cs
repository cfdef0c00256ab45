/*
 * Gives the order picking page a parameterless constructor that builds its layout from XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        #region Constructors
        public OrderPickingPage ()
        {
            // Must run before any XAML-named element is used, or those fields stay null.
            InitializeComponent();
        }

        #endregion
    }
}
