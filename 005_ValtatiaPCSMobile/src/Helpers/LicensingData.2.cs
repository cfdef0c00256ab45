/*
 * Creates the app's licensing object at start-up and checks the stored license once. The license
 * file lives under local application data, and the device name plus the platform and app version
 * identify this install to the licensing library. Because Init is async void, callers cannot await
 * the check, and its errors are only logged.
 */
using Valtatia.Licensing;
using System;
using System.IO;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Helpers
{
    public static class LicensingData
    {
        public const String LICENSE_FILE = "LicenseFile.dat";
        public const String PRODUCT_GUID = "00000000-0000-0000-0000-000000000000";
        public const String PRODUCT_PUBLIC_KEY = "MIICCQKCAgChGuUPQfgAey33cpdQh1PpjmJM9ZRDVNVzCjn+IqF9fQ18vE9wCxj6prmd9MBkxKy0T54wu9k8iRSl6PCtNEXHea8f57ZkVxmI7b+gk1fJEP52Zeb8xBLjmDY9/g/dtwIUAe3PZeUlBKr7tTmGbC7HejSbp8ewJ2UyOsfGIFav0MgiMFeaSt/xbSa7B9f7dH4zNT/R1OQaOAtxGbTyUp5briCCXFHSLeT8SlyUE5JSQYKZgYCAi2WFaR1akjsPciQ2F/SNLSlPHQYofLewLgUjIwutC0XvpyUJ7M4Goc6Jp2Mh3kQwEy2NwkZwOE+EjhNKAzI9n2zrf7zJfxjbfZtF0KR24U8QjQSzoPOQgcJR5LrKHv/Gv2N1SJVYV9tpUYtGaLOJ6xyIVwdRaAgfDACDl8qgZiWSWKLKFev+TNAMi+q3XP/Sz6sNEyZY8H66eDpRAodGx6bavhXS6RKLt2SPzoIXhY2O/REj2vZYLFHG6LS0JIRNRA1gbG7+jxh7OJo9qxbnfiCn06m/07RtBYhszofX8g/zPRs1+I2L23O7KRbsPXbWq2maN9H1xwi5+uNMOkCc4crgePIoU5gszDWOp4hxKoBlfaJqqqXfkNkhBLzeYCLxNgSfKF4yzhdWVcONPrroE4TydB4qe02m0nWLrmSl2bAl47wi82jUIHpYSQIDAQAB";
        /// <summary>
        /// Null until Init runs.
        /// </summary>
        public static Valtatia.Licensing.Licensing Licensing { get; private set; }
        public static async void Init()
        {
            // Must run before CurrentVersion is read when building the platform string below.
            global::Xamarin.Essentials.VersionTracking.Track();

            Licensing = new Valtatia.Licensing.Licensing();
            Licensing.Initialize(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), LICENSE_FILE), new Guid(PRODUCT_GUID), AppSettings.Instance.DeviceName,
                Device.RuntimePlatform + " (" + global::Xamarin.Essentials.VersionTracking.CurrentVersion + ")", PRODUCT_PUBLIC_KEY);

            // Only the license check is guarded; an exception from Initialize above escapes this
            // method.
            try
            {
                var btLicenseResult = await Licensing.CheckLicenseAsync();

                switch (btLicenseResult)
                {
                    case ResultStatus.Activated:
                        Licensing.ExpireLicense();

                        break;
                    case ResultStatus.ActivatedTrial:
                        Licensing.ExpireLicense();

                        break;
                }
            }
            catch (Exception ex)
            {
                // If logging to the database fails too, the original exception goes to the
                // AppSettings SQLite error log with the method name as its tag.
                try
                {
                    await App.Database.AddLog(ex);
                }
                catch (Exception)
                {

                    AppSettings.Instance.LogSqliteError(ex, "LicensingData.Init");
                }
            }
        }

        /// <summary>
        /// Starts empty; nothing in this class assigns it.
        /// </summary>
        public static string LicenseState = "";
    }


}
