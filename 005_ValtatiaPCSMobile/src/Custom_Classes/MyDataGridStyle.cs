using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// The app's grid look (resource key "MyDataGridStyle"): the header in GridHeaderColor and every
	/// other row in GridAltRowColor, as the lists show them, from App.xaml's colours.
	/// </summary>
	public class MyDataGridStyle : DataGridStyle
	{
		public override Color GetHeaderBackgroundColor()
		{
			return AppColor("GridHeaderColor", base.GetHeaderBackgroundColor());
		}

		public override Color GetAlternatingRowBackgroundColor()
		{
			return AppColor("GridAltRowColor", base.GetAlternatingRowBackgroundColor());
		}

		public override Color GetSelectionBackgroundColor()
		{
			return AppColor("SelectedColor", base.GetSelectionBackgroundColor());
		}

		public override Color GetSelectionForegroundColor()
		{
			return Color.White;
		}

		static Color AppColor(string strKey, Color cDefault)
		{
			if (Application.Current != null && Application.Current.Resources.TryGetValue(strKey, out object objValue) && objValue is Color)
				return (Color)objValue;
			return cDefault;
		}
	}
}
