using Acr.UserDialogs;
using Valtatia.Barcoding;
using FreshMvvm;
using Syncfusion.XForms.TextInputLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Plugin.SimpleAudioPlayer;
namespace Valtatia.PCS.Mobile.Views
{
	public partial class SubOpPage : BaseScannerPage
	{
		#region Named parts
		private Syncfusion.XForms.PopupLayout.SfPopupLayout popup;
		private Button btnNewSubOp;
		private Button btnBatch;
		private Button btnProductBatch;
		private Button btnItemLookup;
		private Picker pkrProductType;
		private Entry txtEANCode;
		private Syncfusion.ListView.XForms.SfListView lvItems;
		#endregion

		#region Templates
		/// <summary>
		/// A grid column as the code UI writes it, its width given to the constructor (Forms' own
		/// ColumnDefinition takes none); it is handed on as Forms' column.
		/// </summary>
		private class ColumnDefinition
		{
			private readonly global::Xamarin.Forms.ColumnDefinition m_cdColumn = new global::Xamarin.Forms.ColumnDefinition();

			public ColumnDefinition()
			{
			}

			public ColumnDefinition(GridLength glWidth)
			{
				Width = glWidth;
			}

			public GridLength Width
			{
				get { return m_cdColumn.Width; }
				set { m_cdColumn.Width = value; }
			}

			public static implicit operator global::Xamarin.Forms.ColumnDefinition(ColumnDefinition cdColumn) => cdColumn.m_cdColumn;
		}
		#endregion
	}
}
