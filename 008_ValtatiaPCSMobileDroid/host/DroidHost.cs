// Host example for the Android head (008) on the Android stand-in (stubs/Android). It does Android's
// part and no more: it starts the app's launcher activity (SplashActivity) with the intent a launcher
// or another app sends (android.intent.extra.TEXT = the configuration bundle, or BACK_UP_SETTINGS = a
// settings backup), which starts MainActivity, which loads the Forms App. Then it takes what a user
// does on the hand-held as typed commands: hardware barcode scans, answers to the next dialogs, text
// typed into fields, taps, Back; and it prints the current page and its fields.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Input;
using Android.App;
using Android.Content;
using Android.StandIn;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Droid.Host
{
	/// <summary>
	/// Drives the app as a user would. Start launches it, and Execute runs one typed command and
	/// reports what followed. The three counters and m_pLastPage remember what has already been
	/// reported, so each dialog, sound, activity and page change is printed once. m_lstFields holds
	/// the fields of the last page listing.
	/// </summary>
	public class DroidHost
	{
		#region Fields

		/// <summary>
		/// The extra's key under which Start passes a settings backup to the launcher activity.
		/// </summary>
		public const string BACK_UP_SETTINGS = "BACK_UP_SETTINGS";

		/// <summary>
		/// Indexes into AndroidDevice.AlertsShown, SoundsPlayed and StartedActivities. Happenings
		/// prints the entries from these positions up to the current counts, then moves the
		/// positions forward.
		/// </summary>
		private int m_intAlertsSeen;
		private int m_intSoundsSeen;
		private int m_intActivitiesSeen;
		/// <summary>
		/// The page at the last report or listing. A different page makes Happenings print a "now
		/// on" line.
		/// </summary>
		private Page m_pLastPage;

		/// <summary>The numbered fields of the last page listing (what `set`, `enter` and `tap` name).</summary>
		private readonly List<object> m_lstFields = new List<object>();

		#endregion

		#region Properties

		/// <summary>How long a command waits for the app's work to finish before its output is read.</summary>
		public int SettleMilliseconds { get; set; } = 700;

		/// <summary>
		/// The page the user sees: the top modal page, else the main page, down through navigation
		/// stacks, tabs and flyouts.
		/// </summary>
		public static Page CurrentPage
		{
			get
			{
				// Before the Forms Application exists, or before it has a main page, there is no
				// page to return.
				Page pPage = global::Xamarin.Forms.Application.Current?.MainPage;
				if (pPage == null)
					return null;
				// The modal stack is read from the main page's navigation, and its last entry is
				// the topmost modal page.
				IReadOnlyList<Page> lstModals = pPage.Navigation.ModalStack;
				if (lstModals.Count > 0)
					pPage = lstModals[lstModals.Count - 1];
				// Descends one container per pass. For example, a FlyoutPage whose Detail is a
				// NavigationPage ends on that NavigationPage's current page.
				while (true)
				{
					if (pPage is NavigationPage npPage && npPage.CurrentPage != null)
						pPage = npPage.CurrentPage;
					else if (pPage is TabbedPage tpPage && tpPage.CurrentPage != null)
						pPage = tpPage.CurrentPage;
					else if (pPage is FlyoutPage fpPage && fpPage.Detail != null)
						pPage = fpPage.Detail;
					else
						return pPage;
				}
			}
		}

		#endregion

		#region Start

		/// <summary>
		/// Starts the app as the launcher does, with the given extras (null = not sent), and waits
		/// until SplashActivity, MainActivity and the App's start have run.
		/// </summary>
		public Activity Start(string strExtraText, string strBackUpSettings)
		{
			// As on Android, the app's LocalApplicationData (settings store, SQLite cache) and ApplicationData
			// (logs) are folders in its private files folder, and they exist.
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateDirectory(Path.Combine(AndroidDevice.FilesDir, ".local", "share")).FullName);
			// XDG_DATA_HOME and XDG_CONFIG_HOME are set before any app assembly is loaded or
			// started, so the app's data and config folders resolve inside the device's files
			// folder.
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(AndroidDevice.FilesDir, ".config")).FullName);
			// The walk starts from the assembly that holds Resource, the app head itself, with an
			// empty set of seen names.
			LoadAppAssemblies(typeof(Resource).Assembly, new HashSet<string>());
			var dicExtras = new Dictionary<string, string>();
			// Only the extras that were given are put into the intent; a null argument leaves that
			// key out.
			if (strExtraText != null)
				dicExtras[Intent.ExtraText] = strExtraText;
			if (strBackUpSettings != null)
				dicExtras[BACK_UP_SETTINGS] = strBackUpSettings;
			Activity.StartMainLauncher(typeof(Resource).Assembly, dicExtras);
			// Settle runs the work that SplashActivity, MainActivity and the App start have posted
			// to the main thread, and Activity.Current is read only after that.
			Settle();
			return Activity.Current;
		}

		/// <summary>
		/// Loads the app's assemblies, as a device has every assembly of the APK: Forms finds the
		/// [assembly: Dependency] and [assembly: ExportRenderer] registrations in the loaded ones.
		/// </summary>
		private static void LoadAppAssemblies(Assembly aAssembly, HashSet<string> hsSeen)
		{
			foreach (AssemblyName anName in aAssembly.GetReferencedAssemblies())
			{
				// Names are tracked by full name, so an assembly that is reached along several
				// paths, or through a cycle, is loaded and walked only once.
				if (!hsSeen.Add(anName.FullName))
					continue;
				try
				{
					// If Assembly.Load fails, that assembly and its references are skipped.
					LoadAppAssemblies(Assembly.Load(anName), hsSeen);
				}
				catch (Exception)
				{
					// Not in the program's folder: the framework's optional parts.
				}
			}
		}

		/// <summary>Waits until the main thread has run what the app posted.</summary>
		public void Settle(int intMilliseconds = -1)
		{
			// A negative argument, the default, means SettleMilliseconds. With 700, the main
			// thread is drained once at once and then after each of seven 100 ms sleeps: eight
			// drains over about 700 ms. With 0 it is drained only once.
			int intWait = intMilliseconds < 0 ? SettleMilliseconds : intMilliseconds;
			AndroidDevice.DrainMainThread();
			for (int intDone = 0; intDone < intWait; intDone += 100)
			{
				Thread.Sleep(100);
				AndroidDevice.DrainMainThread();
			}
		}

		#endregion

		#region Commands

		public const string HELP =
			"page                   print the current page and its numbered fields\n" +
			"scan <barcode> [sym]   pull the scanner trigger over a barcode (sym e.g. EAN13, CODE128, GS1_128, QRCODE)\n" +
			"answer <yes|no|text>   answer the next dialog (queue answers before the action that asks)\n" +
			"set <n> <text>         type text into field n (entry, editor), choose an item (picker), on/off (switch)\n" +
			"enter <n>              press Enter in field n (in a search box: its search key)\n" +
			"tap <n|text>           tap field n (a list or grid row: selects it as the list does; a radio button: checks it), or the button / menu item / list row / radio button with that text\n" +
			"swipe <n> [left|right] swipe the row of field n (default left: e.g. Pending Purchase Orders selects the row so)\n" +
			"sign                   draw a stroke on the page's signature pad\n" +
			"pick <file>            the next file picker answers with this file\n" +
			"back                   press Back\n" +
			"wait <seconds>         let the app work\n" +
			"quit                   close the app";

		/// <summary>Runs one typed command and returns what to print.</summary>
		public string Execute(string strLine)
		{
			// A null line is treated as empty. For example, "TAP  Save" becomes the command "tap"
			// with the rest "Save".
			string strTrim = (strLine ?? "").Trim();
			if (strTrim.Length == 0)
				return "";
			int intSpace = strTrim.IndexOf(' ');
			string strCommand = (intSpace < 0 ? strTrim : strTrim.Substring(0, intSpace)).ToLowerInvariant();
			string strRest = intSpace < 0 ? "" : strTrim.Substring(intSpace + 1).Trim();

			// page and help only read state. They do not touch the activity, do not wait, and do
			// not report happenings.
			if (strCommand == "page")
				return DescribePage();
			if (strCommand == "help" || strCommand == "?")
				return HELP;

			string strResult;
			try
			{
				// Every key press and touch is a user interaction for the activity.
				Activity.Current?.Touch();
				strResult = Run(strCommand, strRest);
			}
			catch (Exception ex)
			{
				// A failing command, such as a bad field number, becomes an "error:" line instead
				// of ending the session.
				strResult = "error: " + ex.Message;
			}
			// The wait and the report follow every command, including one that failed, so the
			// effects of a partly run command still show.
			Settle();
			return Join(strResult, Happenings());
		}

		private string Run(string strCommand, string strRest)
		{
			// At most two parts: the first word and the remaining text. For example, "2 hello
			// world" gives ["2", "hello world"], so text typed by set may contain spaces.
			string[] astrArgs = strRest.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
			switch (strCommand)
			{
				case "scan":
					if (astrArgs.Length == 0)
						return "scan what?";
					// scan splits the whole rest. The barcode is the first word, and the symbology
					// is the last word if there is more than one word; otherwise it is CODE128.
					// For example, "123 EAN13" gives "123" and "EAN13".
					string[] astrScan = strRest.Split(' ', StringSplitOptions.RemoveEmptyEntries);
					string strSymbology = astrScan.Length > 1 ? astrScan[astrScan.Length - 1] : "CODE128";
					// Feed reports false when no scanner is open to take the barcode.
					return ScannerHardware.Feed(astrScan[0], strSymbology) ? "" :
						"no scanner is open (the device has no scanner SDK: set SharedLibraries in AndroidDevice.settings, or choose a scanner in the app's settings)";
				case "answer":
					// yes and ok queue true, no queues false, and any other text is queued as text
					// for a prompt. The answers wait in the queue for dialogs that come later.
					if (strRest.Equals("yes", StringComparison.OrdinalIgnoreCase) || strRest.Equals("ok", StringComparison.OrdinalIgnoreCase))
						AndroidDevice.AlertAnswers.Enqueue(true);
					else if (strRest.Equals("no", StringComparison.OrdinalIgnoreCase))
						AndroidDevice.AlertAnswers.Enqueue(false);
					else
						AndroidDevice.AlertAnswers.Enqueue(strRest);
					return "";
				case "set":
					if (astrArgs.Length == 0)
						return "set which field?";
					// set with a field number but no text sets an empty string. The field is
					// changed on the main thread through OnMain.
					return OnMain(() => SetField(Field(astrArgs[0]), astrArgs.Length > 1 ? astrArgs[1] : ""));
				case "enter":
					return OnMain(() =>
					{
						// enter treats the whole rest as the field number.
						object objField = Field(strRest);
						if (objField is Entry eEntry)
							eEntry.SendCompleted();
						else if (objField is SearchBar sbSearch)
							((ISearchBarController)sbSearch).OnSearchButtonPressed();
						else
							return "not an entry";
						return "";
					});
				case "tap":
					// A number names a field from the last listing. Anything else is matched
					// against the text of the page's buttons, menu items, rows and radio buttons,
					// as in "tap Save".
					return OnMain(() => Tap(int.TryParse(strRest, out _) ? Field(strRest) : FindByText(strRest)));
				case "swipe":
					// The direction is left unless the second word is "right".
					return OnMain(() => Swipe(Field(astrArgs.Length > 0 ? astrArgs[0] : ""), astrArgs.Length > 1 && astrArgs[1].Equals("right", StringComparison.OrdinalIgnoreCase) ? SwipeDirection.Right : SwipeDirection.Left));
				case "sign":
					return OnMain(Sign);
				case "pick":
					// The file is checked on the host and queued with its full path for the next
					// file picker.
					if (!File.Exists(strRest))
						return "no file " + strRest;
					AndroidDevice.FilesToPick.Enqueue(Path.GetFullPath(strRest));
					return "";
				case "back":
					return OnMain(() =>
					{
						Activity.Current?.OnBackPressed();
						return "";
					});
				case "wait":
					// The seconds are parsed with the invariant culture, so "wait 2.5" waits 2500
					// ms. An empty argument means one second.
					Settle((int)(double.Parse(strRest == "" ? "1" : strRest, System.Globalization.CultureInfo.InvariantCulture) * 1000));
					return "";
				default:
					return "unknown command (help lists them)";
			}
		}

		/// <summary>
		/// The result is read after InvokeOnMainThread returns, so this relies on that call running
		/// the work before it returns.
		/// </summary>
		private static string OnMain(Func<string> fnWork)
		{
			string strResult = null;
			AndroidDevice.InvokeOnMainThread(() => strResult = fnWork());
			return strResult;
		}

		private object Field(string strNumber)
		{
			// Field numbers are 1-based and refer to the last page listing. A non-number or an
			// out-of-range number throws, and Execute prints the message.
			if (!int.TryParse(strNumber, out int intNumber) || intNumber < 1 || intNumber > m_lstFields.Count)
				throw new ArgumentException("no field " + strNumber + " (page lists them)");
			return m_lstFields[intNumber - 1];
		}

		/// <summary>The button or menu item on the current page whose text is the given one.</summary>
		private object FindByText(string strText)
		{
			var lstFound = new List<object>();
			Page pPage = CurrentPage;
			if (pPage == null)
				throw new ArgumentException("no page");
			Collect(pPage, lstFound);
			// Visible elements are searched before toolbar items, the comparison ignores case, and
			// the first match wins.
			foreach (object objField in lstFound.Concat(pPage.ToolbarItems))
			{
				if (string.Equals(TextOf(objField), strText, StringComparison.OrdinalIgnoreCase))
					return objField;
			}
			throw new ArgumentException("nothing named \"" + strText + "\" on the page");
		}

		private static string SetField(object objField, string strValue)
		{
			// A disabled element is refused before any change is made, just as in Tap.
			if (objField is VisualElement veElement && !veElement.IsEnabled)
				return "it is disabled";
			switch (objField)
			{
				// In Forms, InputView is the base of Entry, Editor and SearchBar, so all three
				// take the text this way.
				case InputView ivInput:
					ivInput.Text = strValue;
					return "";
				case Picker pPicker:
					// A numeric value is a 1-based item number, so "2" picks the second item. Any
					// other value gives -1, which makes the loop below look for an item whose
					// display text matches, ignoring case.
					int intIndex = int.TryParse(strValue, out int intNumber) ? intNumber - 1 : -1;
					// An ItemsSource list takes precedence; otherwise the picker's Items strings
					// are used.
					IList ilItems = pPicker.ItemsSource ?? pPicker.Items.ToList();
					for (int intItem = 0; intIndex < 0 && intItem < ilItems.Count; intItem++)
						if (string.Equals(PickerText(pPicker, ilItems[intItem]), strValue, StringComparison.OrdinalIgnoreCase))
							intIndex = intItem;
					// A number outside the list, or text that no item shows, leaves the selection
					// unchanged.
					if (intIndex < 0 || intIndex >= ilItems.Count)
						return "no item \"" + strValue + "\"";
					pPicker.SelectedIndex = intIndex;
					return "";
				case Switch swSwitch:
					swSwitch.IsToggled = IsOn(strValue);
					return "";
				case CheckBox cbBox:
					cbBox.IsChecked = IsOn(strValue);
					return "";
				case DatePicker dpPicker:
					// DateTime.Parse reads the value with the current culture.
					dpPicker.Date = DateTime.Parse(strValue);
					return "";
				default:
					return "cannot type into " + objField.GetType().Name;
			}
		}

		private static bool IsOn(string strValue)
		{
			// Only "1", "on", "yes" and "true" mean on, with case ignored except for "1". Any
			// other value sets the switch or box off.
			return strValue == "1" || strValue.Equals("on", StringComparison.OrdinalIgnoreCase) ||
				strValue.Equals("yes", StringComparison.OrdinalIgnoreCase) || strValue.Equals("true", StringComparison.OrdinalIgnoreCase);
		}

		private static string Tap(object objField)
		{
			if (objField is VisualElement veElement && !veElement.IsEnabled)
				return "it is disabled";
			switch (objField)
			{
				case Button bButton:
					((IButtonController)bButton).SendClicked();
					return "";
				case MenuItem miItem:
					((IMenuItemController)miItem).Activate();
					return "";
				case Entry eEntry:
					eEntry.Focus();
					return "";
				case RadioButton rbRadio:
					rbRadio.IsChecked = true;
					return "";
				// The row's index is its position among the list's TemplatedItems, the same cells
				// that Collect listed.
				case Cell cRow when cRow.Parent is ListView lvList:
					// A row of a plain list: selects it as the list's SelectionMode allows and raises ItemTapped.
					lvList.NotifyRowTapped(lvList.TemplatedItems.IndexOf(cRow), cRow);
					return "";
			}
			if (objField is View vView)
			{
				// Only the first tap recognizer on the view is fired.
				TapGestureRecognizer tgrTap = vView.GestureRecognizers.OfType<TapGestureRecognizer>().FirstOrDefault();
				if (tgrTap != null)
				{
					tgrTap.SendTapped(vView);
					return "";
				}
			}
			// Other controls (e.g. third-party buttons) run their Command.
			if (objField.GetType().GetProperty("Command")?.GetValue(objField) is ICommand icCommand)
			{
				object objParameter = objField.GetType().GetProperty("CommandParameter")?.GetValue(objField);
				// When CanExecute is false, nothing runs, yet the tap still returns an empty
				// result.
				if (icCommand.CanExecute(objParameter))
					icCommand.Execute(objParameter);
				return "";
			}
			return "nothing to tap on " + objField.GetType().Name;
		}

		/// <summary>A swipe over the row that holds the element (its nearest view with that swipe gesture).</summary>
		private static string Swipe(object objField, SwipeDirection sdDirection)
		{
			// Walks up the parents from the field until it reaches a view with a swipe recognizer
			// for that direction. For example, a label inside a swipeable row leads to the row.
			for (Element elElement = objField as Element; elElement != null; elElement = elElement.Parent)
			{
				if (elElement is View vView && vView.GestureRecognizers.OfType<SwipeGestureRecognizer>().FirstOrDefault(s => s.Direction == sdDirection) is ISwipeGestureController sgcSwipe)
				{
					// The offset is 200 units in the swipe's direction. SendSwipe reports the
					// move, and DetectSwipe then checks it against the recognizer's direction.
					double dblX = sdDirection == SwipeDirection.Left ? -200 : 200;
					sgcSwipe.SendSwipe(vView, dblX, 0);
					sgcSwipe.DetectSwipe(vView, sdDirection);
					return "";
				}
			}
			return "nothing to swipe there";
		}

		/// <summary>A stroke across the page's signature pad (the view that takes a pan).</summary>
		private string Sign()
		{
			var lstFound = new List<object>();
			Collect(CurrentPage, lstFound);
			// The first visible view in page order that has a pan recognizer is taken as the pad.
			View vPad = lstFound.OfType<View>().FirstOrDefault(v => v.GestureRecognizers.OfType<PanGestureRecognizer>().Any());
			if (vPad == null)
				return "no signature pad on the page";
			IPanGestureController pgcPan = vPad.GestureRecognizers.OfType<PanGestureRecognizer>().First();
			// One pan with gesture id 1 goes through ten moves, with x from 10 to 100 and y taking
			// the values 8, 16, 0 and repeating, so the stroke is not a straight line.
			pgcPan.SendPanStarted(vPad, 1);
			for (int intStep = 1; intStep <= 10; intStep++)
				pgcPan.SendPan(vPad, intStep * 10, (intStep % 3) * 8, 1);
			pgcPan.SendPanCompleted(vPad, 1);
			return "";
		}

		#endregion

		#region Output

		/// <summary>Dialogs shown, sounds played and activities started since the last look, and a page change.</summary>
		public string Happenings()
		{
			var sbText = new StringBuilder();
			// AlertsShown and StartedActivities are read under their own locks, and SoundsPlayed
			// is read without one.
			lock (AndroidDevice.AlertsShown)
			{
				for (; m_intAlertsSeen < AndroidDevice.AlertsShown.Count; m_intAlertsSeen++)
					sbText.AppendLine("dialog: " + AndroidDevice.AlertsShown[m_intAlertsSeen]);
			}
			for (; m_intSoundsSeen < AndroidDevice.SoundsPlayed.Count; m_intSoundsSeen++)
				sbText.AppendLine("sound: " + AndroidDevice.SoundsPlayed[m_intSoundsSeen]);
			lock (AndroidDevice.StartedActivities)
			{
				for (; m_intActivitiesSeen < AndroidDevice.StartedActivities.Count; m_intActivitiesSeen++)
				{
					Intent intent = AndroidDevice.StartedActivities[m_intActivitiesSeen];
					sbText.AppendLine("activity: " + (intent.ComponentType?.Name ?? intent.Action) + (intent.Data != null ? " " + intent.Data : ""));
				}
			}
			Page pPage = null;
			// CurrentPage walks Forms pages, so it is read on the main thread.
			AndroidDevice.InvokeOnMainThread(() => pPage = CurrentPage);
			// m_pLastPage is updated even when no page is shown, so a page that appears later
			// counts as a change.
			if (pPage != m_pLastPage && pPage != null)
				sbText.AppendLine("now on " + OnMain(() => PageHeader(pPage)) + " (page lists its fields)");
			m_pLastPage = pPage;
			return sbText.ToString().TrimEnd();
		}

		private static string Join(string strFirst, string strSecond)
		{
			// An empty part is dropped, so the two parts are joined with a newline only when both
			// have text.
			if (string.IsNullOrEmpty(strFirst))
				return strSecond;
			return string.IsNullOrEmpty(strSecond) ? strFirst : strFirst + "\n" + strSecond;
		}

		/// <summary>The current page: its name, page model and title, then its fields, numbered where they take input.</summary>
		public string DescribePage()
		{
			return OnMain(() =>
			{
				Page pPage = CurrentPage;
				// Listing the page also records it as the last page, so the next Happenings call
				// does not announce it again. It also clears the field numbers before they are
				// assigned anew.
				m_pLastPage = pPage;
				m_lstFields.Clear();
				if (pPage == null)
					return "no page shown";
				var sbText = new StringBuilder();
				sbText.AppendLine(PageHeader(pPage));
				var lstElements = new List<object>();
				Collect(pPage, lstElements);
				// Toolbar items come after the page's elements, so their numbers follow those of
				// the fields.
				foreach (object objElement in lstElements.Concat(pPage.ToolbarItems))
				{
					string strLine = DescribeElement(objElement, out bool blnInput);
					if (strLine == null)
						continue;
					// Elements that take input are numbered from 1 in listing order, and the rest
					// are indented to the same column without a number.
					if (blnInput)
					{
						m_lstFields.Add(objElement);
						sbText.AppendLine("  [" + m_lstFields.Count + "] " + strLine);
					}
					else
						sbText.AppendLine("      " + strLine);
				}
				return sbText.ToString().TrimEnd();
			});
		}

		private static string PageHeader(Page pPage)
		{
			// The page model's type is shown only when the BindingContext is set and is not the
			// page itself.
			string strModel = pPage.BindingContext != null && pPage.BindingContext != pPage ? " (" + pPage.BindingContext.GetType().Name + ")" : "";
			string strTitle = string.IsNullOrEmpty(pPage.Title) ? "" : " \"" + pPage.Title + "\"";
			string strState = pPage.IsEnabled ? "" : " [disabled]";
			return pPage.GetType().Name + strModel + strTitle + strState;
		}

		/// <summary>The visible elements under an element, in order.</summary>
		private static void Collect(Element elElement, List<object> lstElements)
		{
			// Depth-first and in order. An invisible element is skipped together with everything
			// under it.
			foreach (Element elChild in ((IElementController)elElement).LogicalChildren)
			{
				if (elChild is VisualElement veChild && !veChild.IsVisible)
					continue;
				lstElements.Add(elChild);
				Collect(elChild, lstElements);
				// A plain list's rows (its cells, as the platform realizes them).
				if (elChild is ListView lvList && !lvList.IsGroupingEnabled)
					foreach (Cell cRow in lvList.TemplatedItems)
					{
						lstElements.Add(cRow);
						Collect(cRow, lstElements);
					}
			}
		}

		private static string DescribeElement(object objElement, out bool blnInput)
		{
			// Elements count as input by default, and the cases below that only show state set
			// this to false.
			blnInput = true;
			string strState = objElement is VisualElement veElement && !veElement.IsEnabled ? " [disabled]" : "";
			switch (objElement)
			{
				case Label lLabel:
					blnInput = lLabel.GestureRecognizers.OfType<TapGestureRecognizer>().Any();
					// A label is listed only if it has text, plain or formatted, and counts as
					// input only if it has a tap recognizer.
					string strLabel = lLabel.Text ?? lLabel.FormattedText?.ToString();
					return string.IsNullOrEmpty(strLabel) ? null : "Label \"" + strLabel + "\"" + strState;
				case Entry eEntry:
					// A non-empty password is shown as four asterisks.
					return "Entry" + Named(eEntry.Placeholder) + ": \"" + (eEntry.IsPassword && !string.IsNullOrEmpty(eEntry.Text) ? "****" : eEntry.Text) + "\"" + strState;
				case Editor edEditor:
					return "Editor" + Named(edEditor.Placeholder) + ": \"" + edEditor.Text + "\"" + strState;
				case SearchBar sbSearch:
					return "SearchBar" + Named(sbSearch.Placeholder) + ": \"" + sbSearch.Text + "\"" + strState;
				case Cell cRow:
					// A row is marked selected when the list's SelectedItem equals the row's
					// BindingContext.
					string strSelected = cRow.Parent is ListView lvList && lvList.SelectedItem != null && lvList.SelectedItem.Equals(cRow.BindingContext) ? " [selected]" : "";
					return "Row" + (TextOf(cRow) != null ? " \"" + TextOf(cRow) + "\"" : "") + strSelected + (cRow.IsEnabled ? "" : " [disabled]");
				case Button bButton:
					return "Button \"" + bButton.Text + "\"" + strState;
				case Picker pPicker:
					return "Picker" + Named(pPicker.Title) + ": " + (pPicker.SelectedItem != null ? "\"" + PickerText(pPicker, pPicker.SelectedItem) + "\"" : "(none)") +
						" of " + (pPicker.ItemsSource?.Count ?? pPicker.Items.Count) + strState;
				case DatePicker dpPicker:
					return "Date: " + dpPicker.Date.ToShortDateString() + strState;
				case Switch swSwitch:
					return "Switch: " + (swSwitch.IsToggled ? "on" : "off") + strState;
				case CheckBox cbBox:
					return "CheckBox: " + (cbBox.IsChecked ? "on" : "off") + strState;
				case RadioButton rbRadio:
					return "RadioButton \"" + rbRadio.ContentAsString() + "\": " + (rbRadio.IsChecked ? "on" : "off") + strState;
				case ToolbarItem tiItem:
					return (tiItem.Order == ToolbarItemOrder.Secondary ? "Menu \"" : "Toolbar \"") + tiItem.Text + "\"" + (tiItem.IsEnabled ? "" : " [disabled]");
				case ProgressBar pbBar:
					blnInput = false;
					// Progress runs from 0 to 1 and is truncated to a whole percent, so 0.456
					// shows as 45%.
					return "Progress " + (int)(pbBar.Progress * 100) + "%";
				case ActivityIndicator aiBusy:
					blnInput = false;
					// An idle indicator returns null and is left out of the listing.
					return aiBusy.IsRunning ? "(busy)" : null;
				// ListView derives from ItemsView<Cell>, which is a separate type from the
				// non-generic ItemsView of CollectionView and CarouselView, so each needs its own
				// case.
				case ItemsView<Cell> ivList:
					blnInput = false;
					return "List: " + Count(ivList.ItemsSource) + " items";
				case ItemsView ivItems:
					blnInput = false;
					return "List: " + Count(ivItems.ItemsSource) + " items";
			}
			// Other controls (third-party): their text, and whether they take a tap.
			string strText = TextOf(objElement);
			// For other controls, a public Command property or a tap recognizer makes them input.
			// A control with neither and no text is left out.
			blnInput = objElement.GetType().GetProperty("Command") != null ||
				(objElement is View vView && vView.GestureRecognizers.OfType<TapGestureRecognizer>().Any());
			if (strText == null && !blnInput)
				return null;
			return objElement.GetType().Name + (strText != null ? " \"" + strText + "\"" : "") + strState;
		}

		private static string Named(string strName)
		{
			return string.IsNullOrEmpty(strName) ? "" : " <" + strName + ">";
		}

		private static string PickerText(Picker pPicker, object objItem)
		{
			// The display binding's Path is read as a single property name by reflection. A path
			// that is not one property of the item gives null.
			if (pPicker.ItemDisplayBinding is Binding bDisplay && objItem != null && !string.IsNullOrEmpty(bDisplay.Path))
				return objItem.GetType().GetProperty(bDisplay.Path)?.GetValue(objItem)?.ToString();
			return objItem?.ToString();
		}

		private static string TextOf(object objElement)
		{
			if (objElement is RadioButton rbRadio)
				return rbRadio.ContentAsString();
			// Only a public property named Text of type string counts; otherwise the element has
			// no text.
			PropertyInfo piText = objElement.GetType().GetProperty("Text");
			return piText != null && piText.PropertyType == typeof(string) ? (string)piText.GetValue(objElement) : null;
		}

		private static int Count(IEnumerable ieItems)
		{
			// The item count comes from enumerating the whole source, and a null source counts as
			// 0.
			return ieItems == null ? 0 : ieItems.Cast<object>().Count();
		}

		#endregion
	}
}
