using System.ServiceModel;

namespace Valtatia.PCS.Mobile.Droid.PWS
{
	/// <summary>
	/// The operations of the old PCS web service (an ASMX SOAP service in http://tempuri.org/)
	/// that the app calls.
	/// </summary>
	[ServiceContract(Namespace = "http://tempuri.org/")]
	public interface PCSWebServicesSoap
	{
		[OperationContract(Action = "http://tempuri.org/MSAGrading")]
		[XmlSerializerFormat]
		string MSAGrading(long killNumber);
	}

	/// <summary>
	/// The client of the old PCS web service, as a web reference gives it: set Url, then call the
	/// operation (blocking). WCF's BasicHttpBinding does the SOAP 1.1 work.
	/// </summary>
	public partial class PCSWebServices
	{
		#region Properties
		public string Url { get; set; }
		#endregion

		#region Methods
		public string MSAGrading(long killNumber)
		{
			using (ChannelFactory<PCSWebServicesSoap> cfFactory = new ChannelFactory<PCSWebServicesSoap>(new BasicHttpBinding(), new EndpointAddress(Url)))
			{
				return cfFactory.CreateChannel().MSAGrading(killNumber);
			}
		}
		#endregion
	}
}
