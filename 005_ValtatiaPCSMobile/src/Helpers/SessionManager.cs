using System;
using System.Threading;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Helpers
{
	/// <summary>
	/// The operator's session for auto-logout: the Android head sets SessionDuration (the
	/// AutoLogoutInterval setting, in minutes), starts the timer once and extends the session on
	/// every touch or key. When no interaction came for SessionDuration, SessionExpired is raised
	/// once on the main thread (the logged-on page model's AutoLogout listens). A duration of zero
	/// (the setting's default) never expires.
	/// </summary>
	public class SessionManager
	{
		#region Fields
		static readonly Lazy<SessionManager> ms_lInstance = new Lazy<SessionManager>(() => new SessionManager());

		readonly object m_oLock = new object();
		Timer m_tTimer;
		DateTime m_dtLastInteraction = DateTime.UtcNow;
		bool m_blnExpired;
		#endregion Fields

		#region Properties
		public static SessionManager Instance => ms_lInstance.Value;

		/// <summary>
		/// Time without interaction after which the session ends; zero or less turns auto-logout off.
		/// </summary>
		public TimeSpan SessionDuration { get; set; }
		#endregion Properties

		#region Events
		public event EventHandler SessionExpired;
		#endregion Events

		#region Methods
		/// <summary>
		/// Starts counting from now.
		/// </summary>
		public void StartBackgroundTimer()
		{
			lock (m_oLock)
			{
				if (m_tTimer == null)
					m_tTimer = new Timer(OnTimerExpire, null, Timeout.Infinite, Timeout.Infinite);
			}
			ExtendSession();
		}

		/// <summary>
		/// The operator did something: the session runs SessionDuration from now.
		/// </summary>
		public void ExtendSession()
		{
			lock (m_oLock)
			{
				m_dtLastInteraction = DateTime.UtcNow;
				m_blnExpired = false;
				if (m_tTimer != null && SessionDuration > TimeSpan.Zero)
					m_tTimer.Change(SessionDuration, Timeout.InfiniteTimeSpan);
			}
		}

		void OnTimerExpire(object oState)
		{
			lock (m_oLock)
			{
				if (m_blnExpired || SessionDuration <= TimeSpan.Zero)
					return;

				// An interaction after the timer was armed moves the end on.
				TimeSpan tsLeft = m_dtLastInteraction + SessionDuration - DateTime.UtcNow;
				if (tsLeft > TimeSpan.Zero)
				{
					m_tTimer.Change(tsLeft, Timeout.InfiniteTimeSpan);
					return;
				}
				m_blnExpired = true;
			}
			Device.BeginInvokeOnMainThread(() => SessionExpired?.Invoke(this, EventArgs.Empty));
		}
		#endregion Methods
	}
}
