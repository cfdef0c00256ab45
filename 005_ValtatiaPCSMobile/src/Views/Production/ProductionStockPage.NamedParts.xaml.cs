using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;

using Syncfusion.SfDataGrid.XForms;
using Valtatia.Barcoding;
using Valtatia.Licensing;
using Newtonsoft.Json;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
namespace Valtatia.PCS.Mobile.Views.Production
{
	public partial class ProductionStockPage : BaseScannerPage
	{
		#region Named parts
		private Syncfusion.ListView.XForms.SfListView slvListItems;
		#endregion

		#region Templates
		/// <summary>What the code UI hands a template: the page (root) and the parts it sits in.</summary>
		private abstract class PageTemplate
		{
			internal ProductionStockPage root;
			internal object[] parentValues;

			internal abstract object LoadDataTemplate();
		}

		/// <summary>The list's header: the seven column titles.</summary>
		private sealed class HeaderTemplateLoader : PageTemplate
		{
			internal override object LoadDataTemplate() => root.CreateStockHeaderTemplate().CreateContent();
		}

		/// <summary>A product line: the XAML's "ItemTemplate" resource.</summary>
		private sealed class ItemTemplateLoader : PageTemplate
		{
			internal override object LoadDataTemplate() => ((DataTemplate)root.Resources["ItemTemplate"]).CreateContent();
		}
		#endregion
	}
}
