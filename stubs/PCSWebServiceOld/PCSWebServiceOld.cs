// Stand-in: the old PCS web service (an ASMX SOAP service, http://tempuri.org/) that the mobile
// app's MSA grading screen asks for a carcass's grade through 008's PWS.PCSWebServices client.
// Answers on http://127.0.0.1:<port>/PCSWebService.asmx (SOAP 1.1, SoapCore) from a folder:
//   <grades>/<kill number>.txt   the grade of that kill, as text (read at each call)
// MSAGrading(killNumber) -> the file's text, trimmed; "" when the kill has no file (no grade).
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using SoapCore;

namespace Valtatia.Stubs.PCSWebServiceOld
{
	[ServiceContract(Namespace = "http://tempuri.org/")]
	public interface IPCSWebServices
	{
		[OperationContract(Action = "http://tempuri.org/MSAGrading")]
		[XmlSerializerFormat]
		string MSAGrading(long killNumber);
	}

	public sealed class PCSWebServices : IPCSWebServices
	{
		#region Fields
		private readonly string m_strGrades;
		#endregion

		public PCSWebServices(string strGrades)
		{
			m_strGrades = strGrades;
		}

		public string MSAGrading(long killNumber)
		{
			string strFile = Path.Combine(m_strGrades, killNumber + ".txt");
			return File.Exists(strFile) ? File.ReadAllText(strFile).Trim() : "";
		}
	}

	/// <summary>The running service: Url is what the app's PCSWebServiceOldUrl setting takes.</summary>
	public sealed class PCSWebServiceHost : IDisposable
	{
		#region Fields
		private readonly WebApplication m_waApp;
		#endregion

		#region Properties
		public string Grades { get; }
		public int Port { get; }
		public string Url => "http://127.0.0.1:" + Port + "/PCSWebService.asmx";
		#endregion

		/// <param name="strGrades">Folder of &lt;kill number&gt;.txt grade files.</param>
		/// <param name="intPort">Port on 127.0.0.1; 0 takes a free one.</param>
		public PCSWebServiceHost(string strGrades, int intPort = 0)
		{
			Grades = Path.GetFullPath(strGrades);
			Directory.CreateDirectory(Grades);
			Port = intPort != 0 ? intPort : FreePort();
			WebApplicationBuilder wabBuilder = WebApplication.CreateBuilder();
			wabBuilder.Logging.ClearProviders();
			wabBuilder.WebHost.UseUrls("http://127.0.0.1:" + Port);
			wabBuilder.Services.AddSoapCore();
			wabBuilder.Services.AddSingleton<IPCSWebServices>(new PCSWebServices(Grades));
			m_waApp = wabBuilder.Build();
			((IApplicationBuilder)m_waApp).UseSoapEndpoint<IPCSWebServices>("/PCSWebService.asmx", new SoapEncoderOptions(), SoapSerializer.XmlSerializer);
		}

		public void Start()
		{
			m_waApp.StartAsync().GetAwaiter().GetResult();
		}

		public void Dispose()
		{
			m_waApp.StopAsync().GetAwaiter().GetResult();
			((IDisposable)m_waApp).Dispose();
		}

		private static int FreePort()
		{
			TcpListener tlPort = new TcpListener(IPAddress.Loopback, 0);
			tlPort.Start();
			int intPort = ((IPEndPoint)tlPort.LocalEndpoint).Port;
			tlPort.Stop();
			return intPort;
		}
	}
}
