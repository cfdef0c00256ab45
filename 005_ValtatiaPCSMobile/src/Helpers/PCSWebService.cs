using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Helpers
{
	/// <summary>
	/// The old PCS web service (MSA grading), reached through the platform's IPCSWebService: the
	/// screens set WebServiceUri from the PCSWebServiceOldUrl setting before each call, and Client
	/// is the platform service opened on that address.
	/// </summary>
	public static class PCSWebService
	{
		#region Properties
		public static string WebServiceUri { get; set; }

		public static IPCSWebService Client
		{
			get
			{
				IPCSWebService pwsClient = DependencyService.Get<IPCSWebService>();
				pwsClient.Open(WebServiceUri);
				return pwsClient;
			}
		}
		#endregion
	}
}
