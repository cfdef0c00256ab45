// Stand-in for Acr.UserDialogs (not served here), written from the app's calls (Alert, PromptAsync,
// DatePromptAsync, and the Android head's Init): every dialog is answered through Xamarin.Forms' own
// dialogs on Application.Current.MainPage (DisplayAlert / DisplayPromptAsync), so whatever platform
// shows those (the device, or the platform stand-in) shows these. A date is asked for as text in the
// current culture's short date form.
using System;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Acr.UserDialogs
{
	#region Results and options
	public enum InputType
	{
		Default,
		Email,
		Name,
		Number,
		DecimalNumber,
		NumericPassword,
		Password,
		Phone,
		Url
	}

	public class PromptResult
	{
		public PromptResult(bool ok, string text)
		{
			Ok = ok;
			Text = text;
		}

		public bool Ok { get; private set; }
		public string Text { get; private set; }
	}

	public class DatePromptResult
	{
		public DatePromptResult(bool ok, DateTime selectedDate)
		{
			Ok = ok;
			SelectedDate = selectedDate;
		}

		public bool Ok { get; private set; }
		public DateTime SelectedDate { get; private set; }
	}
	#endregion

	public interface IUserDialogs
	{
		IDisposable Alert(string message, string title = null, string okText = null);
		Task<PromptResult> PromptAsync(string message, string title = null, string okText = null, string cancelText = null, string placeholder = "", InputType inputType = InputType.Default, CancellationToken? cancelToken = null);
		Task<DatePromptResult> DatePromptAsync(string title = null, DateTime? selectedDate = null, CancellationToken? cancelToken = null);
	}

	public static class UserDialogs
	{
		private static IUserDialogs s_iudInstance = new FormsUserDialogs();

		/// <summary>
		/// Takes the Android activity on the device; the dialogs here need only Xamarin.Forms' main page.
		/// </summary>
		public static void Init(object activity)
		{
		}

		public static IUserDialogs Instance
		{
			get { return s_iudInstance; }
			set { s_iudInstance = value; }
		}
	}

	/// <summary>
	/// The dialogs on Xamarin.Forms' main page.
	/// </summary>
	public class FormsUserDialogs : IUserDialogs
	{
		#region Fields
		private sealed class Nothing : IDisposable
		{
			public void Dispose()
			{
			}
		}
		#endregion

		private static Page MainPage
		{
			get
			{
				Page pgMain = Application.Current?.MainPage;
				if (pgMain == null)
				{
					throw new InvalidOperationException("No Xamarin.Forms main page to show a dialog on.");
				}
				return pgMain;
			}
		}

		public IDisposable Alert(string message, string title = null, string okText = null)
		{
			Page pgMain = MainPage;
			Device.BeginInvokeOnMainThread(async () => await pgMain.DisplayAlert(title ?? string.Empty, message, okText ?? "OK"));
			return new Nothing();
		}

		/// <summary>
		/// Cancel gives Ok false and empty text.
		/// </summary>
		public async Task<PromptResult> PromptAsync(string message, string title = null, string okText = null, string cancelText = null, string placeholder = "", InputType inputType = InputType.Default, CancellationToken? cancelToken = null)
		{
			string strAnswer = await MainPage.DisplayPromptAsync(title ?? string.Empty, message, okText ?? "OK", cancelText ?? "Cancel", placeholder, -1, KeyboardFor(inputType), string.Empty);
			return new PromptResult(strAnswer != null, strAnswer ?? string.Empty);
		}

		/// <summary>
		/// Asks for the date as text, starting from selectedDate (today when none); cancel or a text
		/// that is no date gives Ok false.
		/// </summary>
		public async Task<DatePromptResult> DatePromptAsync(string title = null, DateTime? selectedDate = null, CancellationToken? cancelToken = null)
		{
			DateTime dtmStart = (selectedDate ?? DateTime.Today).Date;
			string strAnswer = await MainPage.DisplayPromptAsync(title ?? string.Empty, CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, "OK", "Cancel", null, -1, Keyboard.Default, dtmStart.ToString("d", CultureInfo.CurrentCulture));
			DateTime dtmDate;
			if (strAnswer != null && DateTime.TryParse(strAnswer, CultureInfo.CurrentCulture, DateTimeStyles.None, out dtmDate))
			{
				return new DatePromptResult(true, dtmDate.Date);
			}
			return new DatePromptResult(false, dtmStart);
		}

		private static Keyboard KeyboardFor(InputType itType)
		{
			switch (itType)
			{
				case InputType.Email: return Keyboard.Email;
				case InputType.Number:
				case InputType.DecimalNumber:
				case InputType.NumericPassword: return Keyboard.Numeric;
				case InputType.Phone: return Keyboard.Telephone;
				case InputType.Url: return Keyboard.Url;
				case InputType.Name: return Keyboard.Text;
				default: return Keyboard.Default;
			}
		}
	}
}
