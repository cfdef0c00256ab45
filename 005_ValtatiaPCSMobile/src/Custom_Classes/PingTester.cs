using System;
using System.Net.NetworkInformation;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
	/// <summary>
	/// Network test of the Ping Tester page: pings the host typed in (a name or an address) four
	/// times and lists each reply time or failure. Text is the button's caption.
	/// </summary>
	public class PingTester : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(PingTester), "Test", propertyChanged: (b, o, n) => ((PingTester)b).m_btnTest.Text = (string)n);
		#endregion

		#region Fields
		readonly Entry m_eHost = new Entry { Placeholder = "Host name or IP address", Keyboard = Keyboard.Url };
		readonly Button m_btnTest = new Button { Text = "Test" };
		readonly Label m_lblResult = new Label();
		#endregion

		#region Properties
		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		public string Host
		{
			get { return m_eHost.Text; }
			set { m_eHost.Text = value; }
		}

		public string Result => m_lblResult.Text;
		#endregion

		#region Constructors
		public PingTester()
		{
			m_btnTest.Clicked += async (sender, e) => await Test();
			Content = new StackLayout { Children = { m_eHost, m_btnTest, m_lblResult } };
		}
		#endregion

		#region Methods
		/// <summary>
		/// Sends four pings (2 s time-out each) and shows one line per reply.
		/// </summary>
		public async System.Threading.Tasks.Task Test()
		{
			string strHost = (m_eHost.Text ?? string.Empty).Trim();
			if (strHost.Length == 0)
			{
				m_lblResult.Text = "Enter a host to test.";
				return;
			}

			m_btnTest.IsEnabled = false;
			string strResult = string.Empty;
			try
			{
				using (Ping pPing = new Ping())
				{
					for (int i = 0; i < 4; i++)
					{
						PingReply prReply = await pPing.SendPingAsync(strHost, 2000);
						strResult += prReply.Status == IPStatus.Success
							? $"Reply from {prReply.Address}: time={prReply.RoundtripTime}ms{Environment.NewLine}"
							: $"{prReply.Status}{Environment.NewLine}";
					}
				}
			}
			catch (Exception ex)
			{
				strResult += (ex.InnerException ?? ex).Message + Environment.NewLine;
			}
			finally
			{
				m_btnTest.IsEnabled = true;
			}
			m_lblResult.Text = strResult;
		}
		#endregion
	}
}
