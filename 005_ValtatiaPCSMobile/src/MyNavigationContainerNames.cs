/*
 * Defines the names of the login, main, license and loading navigation containers.
 */
namespace Valtatia.PCS.Mobile
{
    public class MyNavigationContainerNames
    {
        /// <summary>
        /// Each value is the same as its field name.
        /// </summary>
        public const string LoginContainer = "LoginContainer";
        public const string MainContainer = "MainContainer";
        public const string LicenseContainer = "LicenseContainer";
        public const string LoadingContainer = "LoadingContainer";
    }
}
