// Stand-in for ZXing.Net.Mobile.Forms' ZXingScannerView (not served here), written from the app's
// Controls/CameraScanner.xaml: the camera is a device, so this is a plain Xamarin.Forms view that
// takes a barcode fed to it (RaiseScanResult, or FeedBarcode with a text and format) and raises
// OnScanResult with it while IsScanning and IsAnalyzing are both on.
using ZXing;
using Xamarin.Forms;

namespace ZXing.Net.Mobile.Forms
{
	public delegate void ScanResultDelegate(Result result);

	public class ZXingScannerView : View
	{
		#region Bindable properties
		public static readonly BindableProperty IsScanningProperty = BindableProperty.Create(nameof(IsScanning), typeof(bool), typeof(ZXingScannerView), false, BindingMode.TwoWay);
		public static readonly BindableProperty IsAnalyzingProperty = BindableProperty.Create(nameof(IsAnalyzing), typeof(bool), typeof(ZXingScannerView), true, BindingMode.TwoWay);
		#endregion

		#region Events
		public event ScanResultDelegate OnScanResult;
		#endregion

		#region Properties
		public bool IsScanning
		{
			get { return (bool)GetValue(IsScanningProperty); }
			set { SetValue(IsScanningProperty, value); }
		}

		public bool IsAnalyzing
		{
			get { return (bool)GetValue(IsAnalyzingProperty); }
			set { SetValue(IsAnalyzingProperty, value); }
		}
		#endregion

		#region Methods
		/// <summary>
		/// Hands a decoded barcode to OnScanResult; ignored while the view is not scanning or analysing.
		/// </summary>
		public void RaiseScanResult(Result result)
		{
			if (IsScanning && IsAnalyzing)
			{
				OnScanResult?.Invoke(result);
			}
		}

		/// <summary>
		/// Feeds a barcode as the camera would have read it.
		/// </summary>
		public void FeedBarcode(string text, BarcodeFormat format)
		{
			RaiseScanResult(new Result(text, null, null, format));
		}
		#endregion
	}
}
