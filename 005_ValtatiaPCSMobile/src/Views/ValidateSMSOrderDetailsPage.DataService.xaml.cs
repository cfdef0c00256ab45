/*
 * Page that builds its XAML layout and titles itself from a localized resource string plus a
 * global value; it also holds a database service field for its data work.
 */
#pragma warning disable CS0108 // Member hides inherited member; missing new keyword
using FreshMvvm;
using Syncfusion.ListView.XForms;
using Acr.UserDialogs;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.XForms.PopupLayout;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        #region Properties
        DBService _dataService;
        #endregion

        public ValidateSMSOrderDetailsPage()
		{
            // Must run first so the XAML-defined controls exist before anything else touches the
            // page.
            InitializeComponent();
            // Joins the two values with one space, so an empty global value leaves a trailing
            // space.
            Title = $"{AppResource.Validate_Title} {Globals.BaseViewModelPreviousView}";
        }
    }
}
