using System;
using Valtatia.AndroidUpdate.Logging;
using Xamarin.Forms;

namespace Valtatia.AndroidUpdate
{
    /// <summary>
    /// UI page used to update the application.
    /// </summary>
    public class UpdateUIPage : ContentPage
    {
        #region Private Members

        private readonly StackLayout m_slContainer;
        private readonly Label m_lblTitle;
        private readonly Grid m_gLayout;
        private readonly Label m_lblStatus;
        private readonly ProgressBar m_pbProgress;
        private readonly Button m_butReturn;

        private readonly UpdateClient m_ucClient;

        #endregion

        #region Public Constructors

        public UpdateUIPage() : this(UpdateManager.UpdateUrlOverride)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public UpdateUIPage(string updateUrlOverride)
        {
            NavigationPage.SetHasBackButton(this, false);
            Title = "Software Update";

            // Portion of the page that contains the text header
            m_slContainer = new StackLayout();

            // Title of the screen
            m_lblTitle = new Label();
            m_lblTitle.Text = "Software Update";
            m_lblTitle.FontSize = (double)new FontSizeConverter().ConvertFromInvariantString("Large");
            m_lblTitle.VerticalOptions = LayoutOptions.Start;
            m_lblTitle.HorizontalOptions = LayoutOptions.CenterAndExpand;

            // Grid layout used to lay out the progress bar and message
            m_gLayout = new Grid()
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            m_gLayout.RowDefinitions.Add(new RowDefinition() { Height = GridLength.Star });
            m_gLayout.RowDefinitions.Add(new RowDefinition() { Height = GridLength.Auto });
            m_gLayout.RowDefinitions.Add(new RowDefinition() { Height = 40 });
            m_gLayout.RowDefinitions.Add(new RowDefinition() { Height = GridLength.Star });

            // Status update label that goes at the top of the progress bar
            m_lblStatus = new Label();
            m_lblStatus.Text = "Preparing...";
            m_lblStatus.HorizontalOptions = LayoutOptions.CenterAndExpand;

            // Progress bar used to stats how far along the update is in the process
            m_pbProgress = new ProgressBar();
            m_pbProgress.MinimumHeightRequest = 40;
            m_pbProgress.HeightRequest = 40;
            m_pbProgress.HorizontalOptions = LayoutOptions.FillAndExpand;
            m_pbProgress.VerticalOptions = LayoutOptions.FillAndExpand;

            // Return to app button that's disabled until the application is updated
            m_butReturn = new Button();
            m_butReturn.Text = "Return to App";
            m_butReturn.IsEnabled = false;
            m_butReturn.VerticalOptions = LayoutOptions.End;
            m_butReturn.HorizontalOptions = LayoutOptions.FillAndExpand;

            // Lay things out on the grid
            m_gLayout.Children.Add(m_lblStatus, 0, 1);
            m_gLayout.Children.Add(m_pbProgress, 0, 2);

            // Adding everything on to the content page and setting it as the formatted content
            m_slContainer.Children.Add(m_lblTitle);
            m_slContainer.Children.Add(m_gLayout);
            m_slContainer.Children.Add(m_butReturn);
            Content = m_slContainer;

            // Wiring up some events
            m_butReturn.Clicked += m_butReturn_Clicked;

            #region Service Setup

            m_ucClient = new UpdateClient() { UpdateUrlOverride = updateUrlOverride }; ;
            m_ucClient.DownloadProgress += m_ucClient_DownloadProgress;

            #endregion

            UpdateProcedure();
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Handles clicks on the return to app button, navigating back from this page.
        /// </summary>
        /// <param name="sender">The object sending the clicked event message.</param>
        /// <param name="e">The event being fired.</param>
        private async void m_butReturn_Clicked(object sender, EventArgs e)
        {
            await this.Navigation.PopAsync();
        }

        /// <summary>
        /// Runs the update procedure.
        /// </summary>
        private async void UpdateProcedure()
        {
            #region Update procedure

            string strResult;
            try
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    m_lblStatus.Text = "Downloading update...";
                });

                // Download the result from the server asynchronously
                byte[] abytApk = await m_ucClient.DownloadUpdate(UpdateManager.PackageName);

                Device.BeginInvokeOnMainThread(() =>
                {
                    m_lblStatus.Text = "Installing update...";
                });

                // Trigger PlatformUpdater for platform-specific code and an update of the platform
                strResult = await UpdateManager.InstallUpdate(abytApk);

                #region Once things are back on the UI thread, finish the experience

                Device.BeginInvokeOnMainThread(() =>
                {
                    // Notify user we are done
                    m_lblStatus.Text = string.IsNullOrEmpty(strResult) ? "Success, app should now close" : "Failure: " + strResult;

                    // Allow user to press the return button
                    m_butReturn.IsEnabled = true;
                });

                #endregion
            }
            catch (Exception ex)
            {
                Log.Error("Error updating application: " + ex.GetType().Name + ": " + ex.Message);

                // Notify the user something went wrong and allow them to try again
                Device.BeginInvokeOnMainThread(() =>
                {
                    m_lblStatus.Text = "Update failed! Please try again.\r\n\r\n" + ex.Message;
                    m_butReturn.IsEnabled = true;
                });
            }

            #endregion
        }

        /// <summary>
        /// Called whenever the download progress event sees an update, so we can report the latest in the update
        /// progress bar. Set this up once to avoid losing time on page startup.
        /// </summary>
        /// <param name="sender">The object that fires off the event.</param>
        /// <param name="e">Enriched event data, describing the event that occurred.</param>
        private void m_ucClient_DownloadProgress(object sender, UpdateClient.DownloadProgressEventArgs e)
        {
            if (e.Total > 0)
            {
                m_pbProgress.Progress = (double)e.Progress / e.Total;
            }
        }

        /// <summary>
        /// Overriding the back button press so that it is always consumed on this page.
        /// </summary>
        /// <returns>Always true.</returns>
        protected override bool OnBackButtonPressed()
        {
            // Consume the back button action
            return true;
        }

        #endregion
    }
}
