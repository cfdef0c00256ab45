/*
 * Code-behind for a compiled XAML page: the constructor builds the view from its markup, and
 * ViewModel casts BindingContext to DataLogsPageModel, so binding any other type makes the getter
 * throw.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;

using Syncfusion.SfDataGrid.XForms;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Data_Logs
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DataLogsPage : BasePage
    {
        public DataLogsPage()
        {
            InitializeComponent();
        }

        public DataLogsPageModel ViewModel
        {
            get
            {
                return (DataLogsPageModel)BindingContext;
            }
        }
    }
}
