// Stand-in for the Valtatia.Licensing licence client. Its licence server cannot be had, so this client
// refuses every check and every activation key: the state stays unlicensed (Inactive once checked) and
// the app's licence gate stays in force. Save writes the local licence file (device, platform, state).
using System;
using System.IO;
using System.Threading.Tasks;

namespace Valtatia.Licensing
{
	public enum ResultStatus
	{
		Success,
		Activated,
		ActivatedTrial,
		NoFreeSeats,
		Expired,
		Invalid,
		Failed
	}

	public enum LicenseStatus
	{
		Unknown,
		Started,
		InTrial,
		Active,
		Inactive
	}

	public class Licensing
	{
		#region Fields
		string m_strLicenseFile;
		Guid m_guiProduct;
		string m_strPlatform;
		string m_strPublicKey;
		#endregion Fields

		#region Properties
		public string DeviceName { get; set; }
		public LicenseStatus LicenseState { get; private set; } = LicenseStatus.Unknown;
		public DateTime ExpiryUTC { get; private set; } = DateTime.MinValue;
		public bool ExpiryUnlimited { get; private set; }
		#endregion Properties

		public event EventHandler LicenseUpdated;

		#region Methods
		public void Initialize(string strLicenseFile, Guid guiProduct, string strDeviceName, string strPlatform, string strPublicKey)
		{
			m_strLicenseFile = strLicenseFile;
			m_guiProduct = guiProduct;
			DeviceName = strDeviceName;
			m_strPlatform = strPlatform;
			m_strPublicKey = strPublicKey;
		}

		/// <summary>
		/// No licence server answers, so no licence is ever confirmed.
		/// </summary>
		public Task<ResultStatus> CheckLicenseAsync()
		{
			SetState(LicenseStatus.Inactive);
			return Task.FromResult(ResultStatus.Invalid);
		}

		/// <summary>
		/// Every key is refused.
		/// </summary>
		public Task<ResultStatus> ActivateLicenseAsync(string strLicenseKey)
		{
			SetState(LicenseStatus.Inactive);
			return Task.FromResult(ResultStatus.Invalid);
		}

		public Task DeleteLicenseAsync()
		{
			if (m_strLicenseFile != null && File.Exists(m_strLicenseFile))
				File.Delete(m_strLicenseFile);
			SetState(LicenseStatus.Unknown);
			return Task.CompletedTask;
		}

		public void ExpireLicense()
		{
			ExpiryUTC = DateTime.UtcNow;
			ExpiryUnlimited = false;
			SetState(LicenseStatus.Inactive);
		}

		public void Save()
		{
			if (m_strLicenseFile == null)
				throw new InvalidOperationException("Licensing is not initialised.");
			File.WriteAllLines(m_strLicenseFile, new[] { m_guiProduct.ToString(), DeviceName ?? string.Empty, m_strPlatform ?? string.Empty, LicenseState.ToString() });
		}

		void SetState(LicenseStatus lsState)
		{
			LicenseState = lsState;
			LicenseUpdated?.Invoke(this, EventArgs.Empty);
		}
		#endregion Methods
	}
}
