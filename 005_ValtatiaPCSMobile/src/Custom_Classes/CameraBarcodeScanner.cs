using System.Threading.Tasks;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// Full-page camera scanner pushed by BasePageModel.ScanBarcodeAsync. Completion gets the first
	/// barcode read, or null when the page is left without a scan; the caller pops the page.
	/// </summary>
	public class CameraBarcodeScanner : ContentPage
	{
		#region Fields
		readonly ZXingScannerView m_zsvScanner;
		#endregion

		#region Properties
		public TaskCompletionSource<ZXing.Result> Completion { get; } = new TaskCompletionSource<ZXing.Result>();

		public ZXingScannerView Scanner => m_zsvScanner;
		#endregion

		#region Constructors
		public CameraBarcodeScanner()
		{
			Title = "Scan";
			m_zsvScanner = new ZXingScannerView { IsScanning = true, IsAnalyzing = true, VerticalOptions = LayoutOptions.FillAndExpand, HorizontalOptions = LayoutOptions.FillAndExpand };
			m_zsvScanner.OnScanResult += (result) =>
			{
				m_zsvScanner.IsAnalyzing = false;
				m_zsvScanner.IsScanning = false;
				Completion.TrySetResult(result);
			};
			Content = m_zsvScanner;
		}
		#endregion

		#region Methods
		protected override void OnDisappearing()
		{
			base.OnDisappearing();
			m_zsvScanner.IsScanning = false;
			Completion.TrySetResult(null);
		}
		#endregion
	}
}
