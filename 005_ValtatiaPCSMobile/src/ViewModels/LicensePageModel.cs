/*
 * Lets the user enter a license key and activate it through the shared
 * Helpers.LicensingData.Licensing object, reporting the outcome with alerts. TestLicenseKey first
 * deletes a license in the Started state, then activates the key, and saves the license only on
 * success. While the view is visible, the model subscribes to LicenseUpdated and refreshes the
 * displayed state. The subscription is removed when the view disappears.
 */
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Exceptions;
using static Valtatia.PCS.Mobile.Helpers.LicensingData;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class LicensePageModel : BasePageModel
    {
        /// <summary>
        /// Starts empty, so the save command shows "License Key is empty!" until a non-blank key is
        /// entered.
        /// </summary>
        private string m_strLicenseKey = "";

        public string LicenseKey
        {
            get => m_strLicenseKey;
            set
            {
                m_strLicenseKey = value;
                RaisePropertyChanged("LicenseKey");
            }
        }

        public Command TestSaveCommand { get; }

        public LicensePageModel()
        {
            TestSaveCommand = new Command(TestLicenseKey);
        }

        private async void TestLicenseKey()
        {
            try
            {
                await ScreenLoading("Checking...");

                if (!string.IsNullOrWhiteSpace(LicenseKey))
                {
                    // A license already in the Started state is deleted before the new key is
                    // activated.
                    if (Helpers.LicensingData.Licensing.LicenseState == LicenseStatus.Started)
                    {
                        await Helpers.LicensingData.Licensing.DeleteLicenseAsync();
                    }

                    switch (await Helpers.LicensingData.Licensing.ActivateLicenseAsync(LicenseKey))
                    {
                        case ResultStatus.Success:
                            // Saving happens only for Success. The other listed results show an
                            // alert and save nothing.
                            Helpers.LicensingData.Licensing.Save();

                            break;
                        case ResultStatus.NoFreeSeats:
                            await Alert("License Key", "There are no free seats for this license key", "OK");

                            break;
                        case ResultStatus.Expired:
                            await Alert("License Key", "This license key has expired", "OK");

                            break;
                        case ResultStatus.Invalid:
                            await Alert("License Key", "Invalid license key", "OK");

                            break;
                        // Any other result ends silently, with no alert and no save.
                        default:
                            break;
                    }
                }
                else
                {
                    await Alert("License Key", "License Key is empty!", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Subscribes on each appearance. The matching unsubscribe on disappearance keeps the
            // handler from being attached more than once.
            Helpers.LicensingData.Licensing.LicenseUpdated += m_lLicensing_LicenseUpdated;
            
            UpdateLicenseState();
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            Helpers.LicensingData.Licensing.LicenseUpdated -= m_lLicensing_LicenseUpdated;
        }
    }
}
