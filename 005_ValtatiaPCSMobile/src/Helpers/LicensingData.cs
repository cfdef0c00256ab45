/*
 * Registers the Syncfusion license key with SyncfusionLicenseProvider; any exception from the
 * registration is caught and dropped, so Init does not throw to its caller.
 */
using Valtatia.Licensing;
using Newtonsoft.Json;
using Syncfusion.Licensing;
using System;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class LicensingData
    {
        #region Fields
        #endregion Fields

        #region Properties
        #endregion Properties

        #region Constructors
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Called from App.OnStart after configuration and settings are loaded.
        /// </summary>
        public static void Init()
        {
            try
            {
                //Syncfusion License Provider
                SyncfusionLicenseProvider.RegisterLicense("<SYNCFUSION_LICENSE_KEY>");
            }
            catch (Exception ex)
            {
            }
        }
        #endregion Methods
    }
}
