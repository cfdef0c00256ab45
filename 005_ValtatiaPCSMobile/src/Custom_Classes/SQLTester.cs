/*
 * Repeatedly runs a query through the SqlConnection and SqlCommand types and logs how long each
 * attempt took, as a view with its own controls. Test starts a polling loop on a background task.
 * Each pass waits for the Delay value, opens a connection with SQLConnectionString, executes
 * SQLQuery, reads every row, and appends a line to either the successful or the failed log. The
 * loop, the button handlers and the entry share instance fields: m_blnIsPing and m_intRunId decide
 * when a loop ends, and m_ssRunLock lets only one loop run at a time. Because the loop runs off
 * the UI thread, label text and scrolling are posted to the main thread.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Custom_Classes
{
    public class SQLTester : ContentView
    {

        #region Properties

        #region Variables
        /// <summary>
        /// Count of attempts in the current run; it is reset to zero each time a run acquires
        /// m_ssRunLock.
        /// </summary>
        private int m_intPingTimes;
        /// <summary>
        /// Cleared by Stop and set again by every call to TestSQLConnection; the loop reads it only
        /// before each pass.
        /// </summary>
        private bool m_blnIsPing = true;
        private string m_strPingAmount = "Tests: 0";
        /// <summary>
        /// Both result logs grow for the life of the view: a new run resets the counter but keeps
        /// earlier lines.
        /// </summary>
        private string m_strSuccessfulResult = string.Empty;
        private string m_strFailedResult = string.Empty;
        private bool m_blnIsScroll = true;
        /// <summary>
        /// Incremented by each run. A loop keeps going only while this value still equals the id it
        /// took, so a later run ends an earlier one.
        /// </summary>
        private int m_intRunId;
        /// <summary>
        /// Has a count of one, so a new loop waits until the previous loop's finally block releases
        /// it.
        /// </summary>
        private readonly SemaphoreSlim m_ssRunLock = new SemaphoreSlim(1, 1);
		#endregion

        #region Delay Property
        /// <summary>
        /// Delay is stored as text in units of 100 ms, so the default "5" gives 500 ms between
        /// attempts.
        /// </summary>
        public static readonly BindableProperty DelayProperty = BindableProperty.Create("Delay",
                                                                                typeof(string),
                                                                                typeof(SQLTester),
                                                                                "5",
                                                                                BindingMode.TwoWay,
                                                                                null,
                                                                                propertyChanged: DelayPropertyChanged);

        /// <summary>
        /// Keeps the entry in step when Delay changes through a binding rather than through the
        /// entry itself.
        /// </summary>
        public static void DelayPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            SQLTester sqltTester = bindable as SQLTester;
            if (sqltTester != null)
            {
                sqltTester.m_eDelay.Text = sqltTester.Delay;
            }
        }

        public string Delay
        {
            set
            {
                SetValue(DelayProperty, value);
                if (m_eDelay != null)
                {
                    m_eDelay.Text = value;
                }
            }
            get
            {
                return (string)GetValue(DelayProperty);
            }
        }
        #endregion

        #region SQLConnectionString Property
        public static readonly BindableProperty SQLConnectionStringProperty = BindableProperty.Create("SQLConnectionString",
                                                                                typeof(string),
                                                                                typeof(SQLTester),
                                                                                "",
                                                                                BindingMode.TwoWay,
                                                                                null);

        public string SQLConnectionString
        {
            set
            {
                SetValue(SQLConnectionStringProperty, value);
            }
            get
            {
                return (string)GetValue(SQLConnectionStringProperty);
            }
        }
		#endregion

		#region SQLQuery Property
		public static readonly BindableProperty SQLQueryProperty = BindableProperty.Create("SQLQuery",
																				typeof(string),
																				typeof(SQLTester),
																				"",
																				BindingMode.TwoWay,
																				null);

		public string SQLQuery
		{
			set
			{
				SetValue(SQLQueryProperty, value);
			}
			get
			{
				return (string)GetValue(SQLQueryProperty);
			}
		}

        #endregion

        #endregion

        #region Networking Results
        /// <summary>
        /// One is created per attempt; it records when the attempt started so the elapsed time can
        /// be computed after it ends.
        /// </summary>
        public class NetworkResult{
            
            /// <summary>
            /// Holds milliseconds, not seconds, because the loop assigns TotalMilliseconds here,
            /// e.g. 250.3 for a quarter-second attempt.
            /// </summary>
            public double PingSeconds { get; set; }
            /// <summary>
            /// Set when the object is created. The loop creates it after the delay and before
            /// opening, so the elapsed time covers open, query and read.
            /// </summary>
            public DateTime Timestamp { get; set; } = DateTime.Now;
            public string ErrorMessage { get; set; } = "None";   
        }
        #endregion

        #region Views
        private Button m_btnTest = new Button();
        private Button m_btnStop = new Button();
        private Entry m_eDelay = new Entry();
        private Label m_lblTests = new Label();
        private Label m_lblSuccessfulResults = new Label();
        private Label m_lblFailedResults = new Label();
        private Label m_lblSuccessfulResultsHeader = new Label();
        private Label m_lblFailedResultsHeader = new Label();
        private ScrollView m_svSuccessfulResults = new ScrollView();
        private ScrollView m_svFailedResults = new ScrollView();
        private CheckBox m_cbScroll = new CheckBox();
        private Label m_lblScrollLabel = new Label();

        private Grid m_gGrid = new Grid();
        private Grid m_gButtonGrid = new Grid();
        #endregion

        #region SQLTester
        /// <summary>
        /// Builds the view in code: a two-button row, then a row with the delay entry spanning
        /// three of five columns plus the scroll checkbox and its label, then the test counter,
        /// then two framed 100-unit-high scroll areas for the logs.
        /// </summary>
        public SQLTester()
        {

            #region Buttons Events
            m_btnTest.Text = "Test";
            m_btnTest.HeightRequest = 40;
            m_btnTest.FontSize = 12;
            m_btnTest.Clicked += M_btnTest_ClickedAsync;
            m_btnStop.Text = "Stop";
            m_btnStop.HeightRequest = 40;
            m_btnStop.FontSize = 12;
            m_btnStop.Clicked += M_btnStop_Clicked;

            m_gButtonGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
            m_gButtonGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });

            Grid.SetColumn(m_btnTest, 0);
            Grid.SetColumn(m_btnStop, 1);

            m_gButtonGrid.Children.Add(m_btnTest);
            m_gButtonGrid.Children.Add(m_btnStop);
            #endregion

            #region Setup Entry
            // Set before TextChanged is attached, so the initial text does not run the handler.
            m_eDelay.Text = Delay;
            m_eDelay.Keyboard = Keyboard.Numeric;
            m_eDelay.TextChanged += M_eDelay_TextChanged;

            m_cbScroll.IsChecked = m_blnIsScroll;
            m_cbScroll.VerticalOptions = LayoutOptions.End;
            m_cbScroll.CheckedChanged += M_cbScroll_CheckedChanged;

            m_lblScrollLabel.Text = "Scroll";
            m_lblScrollLabel.FontSize = 12;
            m_lblScrollLabel.VerticalOptions = LayoutOptions.Center;

            m_gGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
            m_gGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
            m_gGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
            m_gGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });
            m_gGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Star });

            Grid.SetColumn(m_eDelay, 0);
            Grid.SetColumnSpan(m_eDelay, 3);
            Grid.SetColumn(m_cbScroll, 3);
            Grid.SetColumn(m_lblScrollLabel, 4);

            m_gGrid.Children.Add(m_eDelay);
            m_gGrid.Children.Add(m_cbScroll);
            m_gGrid.Children.Add(m_lblScrollLabel);
            #endregion

            #region Setup Labels
            m_lblSuccessfulResults.FontSize = 12;
            m_lblSuccessfulResultsHeader.Text = "Successful:";
            m_lblSuccessfulResultsHeader.FontAttributes = FontAttributes.Bold;
            m_svSuccessfulResults.HeightRequest = 100;
            m_svSuccessfulResults.Content = m_lblSuccessfulResults;


            m_lblFailedResults.FontSize = 12;
            m_lblFailedResultsHeader.Text = "Failed:";
            m_lblFailedResultsHeader.FontAttributes = FontAttributes.Bold;
            m_svFailedResults.HeightRequest = 100;
            m_svFailedResults.Content = m_lblFailedResults;
            #endregion

            #region Setup Results View
            var stlLayout = new StackLayout();
            
            stlLayout.Children.Add(m_gButtonGrid);
            stlLayout.Children.Add(m_gGrid);
            stlLayout.Children.Add(m_lblTests);
            stlLayout.Children.Add(m_lblSuccessfulResultsHeader);
            stlLayout.Children.Add(new Frame() { Content = m_svSuccessfulResults, BorderColor = Color.Black });

            stlLayout.Children.Add(m_lblFailedResultsHeader);
            stlLayout.Children.Add(new Frame() { Content = m_svFailedResults, BorderColor = Color.Black });

            this.Content = stlLayout;
            #endregion
        }
		#endregion

		#region Events
        /// <summary>
        /// Every click calls Test again. A later click makes the running loop end after its current
        /// attempt, and the new loop starts once it has ended.
        /// </summary>
        private async void M_btnTest_ClickedAsync(object sender, EventArgs e)
        {
            await Test();
        }
        /// <summary>
        /// Only clears the flag. The running attempt still completes and is logged, and so does an
        /// attempt whose delay is already under way.
        /// </summary>
        private void M_btnStop_Clicked(object sender, EventArgs e)
        {
            m_blnIsPing = false;
        }
        private void M_eDelay_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Comparing first stops a loop: setting Delay writes m_eDelay.Text, which would raise
            // TextChanged again with the same value.
            if (Delay != e.NewTextValue)
            {
                Delay = e.NewTextValue;
            }
        }
        private void M_cbScroll_CheckedChanged(object sender, CheckedChangedEventArgs e)
        {
            if(m_blnIsScroll != e.Value)
            {
                m_blnIsScroll = e.Value;
            }
        }
		#endregion

		#region Methods
        /// <summary>
        /// Copies the cached strings into the labels. UI work needs the main thread, which is why
        /// the loop posts the same assignments through MainThread.
        /// </summary>
        private void RefreshResultLabels()
        {

            m_lblTests.Text = m_strPingAmount;
            m_lblSuccessfulResults.Text = m_strSuccessfulResult;
            m_lblFailedResults.Text = m_strFailedResult;
        }

        /// <summary>
        /// Does nothing when the Scroll checkbox is cleared. Otherwise it posts an animated scroll
        /// that brings elElement's end into view.
        /// </summary>
        private void ScrollToBottom(ScrollView svView, Element elElement)
        {
            
            if (m_blnIsScroll)
            {
                MainThread.BeginInvokeOnMainThread(async () => {

                    await svView.ScrollToAsync(elElement, ScrollToPosition.End, true);

                });
            }
        }

        /// <summary>
        /// Returns -1 for text that is not an integer or is beyond int's range, so the caller can
        /// treat it as invalid.
        /// </summary>
        private int ConvertToInteger(string strValue)
        {
            if (int.TryParse(strValue, out int intValue))
            {
                return intValue;
            }

            return -1;
        }

        /// <summary>
        /// Because this is async void, callers cannot await the loop or see its exceptions, and
        /// Test's StartNew delegate returns once this method reaches its first unfinished await.
        /// </summary>
        private async void TestSQLConnection()
		{
            // Set before waiting for the lock, so a run started right after Stop does not inherit
            // the cleared flag.
            m_blnIsPing = true;
            // Taken before the wait, so the older loop sees a newer id at its next check and
            // exits. That exit releases the lock this run is waiting for.
            int intRunId = Interlocked.Increment(ref m_intRunId);
            await m_ssRunLock.WaitAsync();
            m_intPingTimes = 0;
            m_strPingAmount = "Tests: " + m_intPingTimes.ToString();

            // The loop runs until Stop clears m_blnIsPing or a later press of Test takes over. The
            // flag is checked only between attempts, so an attempt already in progress still
            // finishes and is logged.
            try
            {
            while (m_blnIsPing && intRunId == Volatile.Read(ref m_intRunId))
			{
                
                #region Delay
                // Delay is scaled by 100 ms: "5" gives 500, "0" gives no wait, and "-2" or "abc"
                // fall back to 1000.
                int intDelay = ConvertToInteger(Delay);
                if (intDelay < 0)
                {
                    intDelay = 1000;
                }
                else
                {
                    intDelay *= 100;
                }

                await Task.Delay(intDelay);
                #endregion

                #region Attempt Connection
                var nrResult = new NetworkResult();

                #region Attempt Connection
                try
				{
                    using (var cSQLConnection = new SqlConnection(SQLConnectionString))
					{
                        // An exception here comes before the inner try and goes to the outer
                        // catch. Both catches log the same line.
                        await cSQLConnection.OpenAsync();

						try
						{
							#region Retrieve Data
							try
							{
                                using (var cSQLCommand = new SqlCommand(SQLQuery, cSQLConnection))
								{

                                    using(SqlDataReader srReader = await cSQLCommand.ExecuteReaderAsync())
									{
										// Rows are read and discarded; reading to the end makes
										// the timing include fetching the full result.
										while (await srReader.ReadAsync())
										{
                                            
										}
									}


									// Elapsed time since the NetworkResult was created. For
									// example, a Timestamp of 10:00:00.000 and a finish at
									// 10:00:00.180 log time=180ms.
									nrResult.PingSeconds = (DateTime.Now - nrResult.Timestamp).TotalMilliseconds;
									m_strSuccessfulResult = m_strSuccessfulResult + "Reply from database: timestamp="+ nrResult.Timestamp.ToString("dd/MM/yyyy hh:mm:ss") + " time=" + nrResult.PingSeconds.ToString() +
										"ms\n";

									ScrollToBottom(m_svSuccessfulResults, m_lblSuccessfulResults);
								}
								}
								catch (Exception)
								{

									// Any exception from the command or reader lands here and is
									// logged as a timeout, whatever its type.
									nrResult.PingSeconds = (DateTime.Now - nrResult.Timestamp).TotalMilliseconds;
									m_strFailedResult = m_strFailedResult + "Request timed out: timestamp=" + nrResult.Timestamp.ToString("dd/MM/yyyy hh:mm:ss") + " time=" + nrResult.PingSeconds.ToString() +
										"ms\n";

									ScrollToBottom(m_svFailedResults, m_lblFailedResults);
									
								}
							#endregion
						}
						finally
						{
                            // Runs whether the query succeeded or failed, before the using block
                            // disposes the connection.
                            cSQLConnection.Close();
						}
					}

				}
				catch (Exception)
				{
                    // Covers failures from constructing or opening the connection; the time logged
                    // runs up to the failure.
                    nrResult.PingSeconds = (DateTime.Now - nrResult.Timestamp).TotalMilliseconds;
                    m_strFailedResult = m_strFailedResult +"Request timed out: timestamp=" + nrResult.Timestamp.ToString("dd/MM/yyyy hh:mm:ss") + " time=" + nrResult.PingSeconds.ToString() +
						"ms\n";

                    ScrollToBottom(m_svFailedResults, m_lblFailedResults);
				}
                #endregion

                #endregion

                // Counted for successes and failures alike, so Tests equals the number of finished
                // attempts in this run.
                m_intPingTimes = m_intPingTimes + 1;
                m_strPingAmount = "Tests: " + m_intPingTimes.ToString();

                // The fields are read when the posted action runs, so the labels show whatever the
                // strings hold at that moment.
                MainThread.BeginInvokeOnMainThread(() =>
                {
                    m_lblTests.Text = m_strPingAmount;
                    m_lblSuccessfulResults.Text = m_strSuccessfulResult;
                    m_lblFailedResults.Text = m_strFailedResult;
                });

			}
            }
            finally
            {
                // Released even if the loop throws, so a waiting run can start.
                m_ssRunLock.Release();
            }
		}

        /// <summary>
        /// The returned task completes when StartNew's delegate returns, at the loop's first
        /// unfinished await, not when the loop ends.
        /// </summary>
        public async Task Test()
        {
            await Task.Factory.StartNew(() => {

                TestSQLConnection();

            });
        }

		#endregion
	}
}
