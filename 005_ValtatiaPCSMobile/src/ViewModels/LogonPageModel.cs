using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>
	/// The login page (root of the login container): the operator's code and password are checked
	/// against the operators in the local cache, then the main container is shown. The page enables
	/// its entries and Login button only while the licence is active (IsLicense).
	/// </summary>
	public class LogonPageModel : BasePageModel
	{
		#region Fields
		private string m_strOperatorCode = string.Empty;
		private string m_strOperatorPassword = string.Empty;
		#endregion Fields

		#region Constructor
		public LogonPageModel()
		{
			LoginCommand = new Command(Login);
		}
		#endregion Constructor

		#region Properties
		public string OperatorCode
		{
			get { return m_strOperatorCode; }
			set { m_strOperatorCode = value; RaisePropertyChanged(nameof(OperatorCode)); }
		}

		public string OperatorPassword
		{
			get { return m_strOperatorPassword; }
			set { m_strOperatorPassword = value; RaisePropertyChanged(nameof(OperatorPassword)); }
		}

		/// <summary>
		/// The setting hides the password entry and logs in on the code alone.
		/// </summary>
		public bool LoginWithoutPassword => AppSettings.Instance.LoginWithoutPassword;

		public string LicensedCompany => AppSettings.Instance.LicensedCompany;

		public Command LoginCommand { get; }
		#endregion Properties

		#region Life cycle
		public override void Init(object initData)
		{
			base.Init(initData);

			if (LicensingData.Licensing != null)
			{
				LicensingData.Licensing.LicenseUpdated += m_lLicensing_LicenseUpdated;
			}
			UpdateLicenseState();
		}

		protected override void ViewIsAppearing(object sender, EventArgs e)
		{
			base.ViewIsAppearing(sender, e);

			// Settings and the licence may have changed on the pages pushed from here.
			RaisePropertyChanged(nameof(LoginWithoutPassword));
			RaisePropertyChanged(nameof(LicensedCompany));
			RaisePropertyChanged(nameof(DeviceSite));
			if (LicensingData.Licensing != null)
			{
				UpdateLicenseState();
			}
		}
		#endregion Life cycle

		#region Methods
		private async void Login()
		{
			try
			{
				await ScreenLoading("Logging in ...");

				int intCode;
				if (!int.TryParse((OperatorCode ?? string.Empty).Trim(), out intCode))
				{
					throw new AlertException("Please enter your operator code!");
				}

				Operator oOperator = App.Database.GetOperator(intCode);
				if (oOperator == null || (!LoginWithoutPassword && (oOperator.OperatorPassword ?? string.Empty) != (OperatorPassword ?? string.Empty)))
				{
					throw new AlertException("Invalid operator code or password!");
				}

				AppSettings.Instance.Operator = oOperator;
				oOperator.LogLogin(AppSettings.Instance.SQLConnectionString, MyDeclaration.DeviceName);

				OperatorPassword = string.Empty;
				CoreMethods.SwitchOutRootNavigation(MyNavigationContainerNames.MainContainer);
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex);
			}
			finally
			{
				ScreenFinished();
			}
		}
		#endregion Methods
	}
}
