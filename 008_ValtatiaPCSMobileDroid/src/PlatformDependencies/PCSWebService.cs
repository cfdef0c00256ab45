/*
 * Wraps the PWS.PCSWebServices proxy for shared code. Open must be called first: it creates the
 * proxy and sets its URL, and MSAGradingAsync uses that instance.
 */
using System;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Interfaces;
using PWS = Valtatia.PCS.Mobile.Droid.PWS;

[assembly: Xamarin.Forms.Dependency(typeof(Valtatia.PCS.Mobile.Droid.PlatformDependencies.PCSWebService))]

namespace Valtatia.PCS.Mobile.Droid.PlatformDependencies
{
    public sealed class PCSWebService : IPCSWebService
    {
        /// <summary>
        /// Null until Open runs; each call to Open replaces it with a new proxy.
        /// </summary>
        PWS.PCSWebServices m_pwsService;

        public PCSWebService()
        {
        }
        
        public void Open(string strUrl)
        {
            m_pwsService = new PWS.PCSWebServices();
            m_pwsService.Url = strUrl;
        }

        public async Task<string> MSAGradingAsync(long lngKillNumber)
        {
            // Task.Run moves the blocking service call off the caller's thread, and the result is
            // awaited before it is returned.
            return await Task.Run(() => m_pwsService.MSAGrading(lngKillNumber));
        }

        public async Task<string> GetBoningRoomEntryCarcassWeightAsync()
        {
            return await Task.Run(() => "");
        }
    }
}
