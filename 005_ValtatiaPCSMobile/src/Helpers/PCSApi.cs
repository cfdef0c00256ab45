using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace Valtatia.PCS.Mobile.Helpers
{
    /// <summary>
    /// Calls of the PCS Mobile web service that are not attachments: the "product not found" email,
    /// sent by the service with the SMTP settings the device passes in the query.
    /// </summary>
    public static class PCSApi
    {
        /// <summary>
        /// Sends the no-product email. The reply is the service's JSON object; a failed call gives
        /// an "Error" entry with the message, which the callers raise as an alert.
        /// </summary>
        public static Dictionary<string, object> SendEmailNoProduct(string strUrl, string strApiKey, NameValueCollection nvcQuery)
        {
            try
            {
                return Attachments.Get<Dictionary<string, object>>(strUrl, "SMS/SendEmailNoProduct", strApiKey, nvcQuery) ?? new Dictionary<string, object>();
            }
            catch (Exception ex)
            {
                return new Dictionary<string, object> { { "Error", ex.Message } };
            }
        }
    }
}
