/*
 * Web service contract. Open takes a URL, and two async calls return the MSA grading and
 * carcass-weight results as strings.
 */
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IPCSWebService
    {
        void Open(string strUrl);
        Task<string> MSAGradingAsync(long lngKillNumber);
        Task<string> GetBoningRoomEntryCarcassWeightAsync();
    }
}
