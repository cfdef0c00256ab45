/*
 * Builds a request for an order's invoice report with ReportFileType set to the base class's
 * CRYSTAL_REPORT constant and a .pdf export type. It adds the credit, signature and signer, posts
 * the request to api/EmailInvoiceReport and returns the bytes that PostRequest yields.
 */
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Models
{
    public class EmailServiceRequest : ReportServiceRequest
    {
        #region Properties

        public long OrderID { get; set; }
        public long CreditID { get; set; }
        public string AcceptedBy { get; set; }
        public byte[] Signature { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// ReportPrimaryKey carries the order ID as text, while OrderID holds it as a number.
        /// </summary>
        public static async Task<byte[]> SendEmailInvoiceReport(string strUrl, string strApiKey, long lngOrderID, byte[] bytSignature, string strAcceptedBy, long lngCreditID)
        {
            EmailServiceRequest esrRequest = new EmailServiceRequest();
            esrRequest.ApiKey = strApiKey;
            esrRequest.ReportFileType = ReportServiceRequest.CRYSTAL_REPORT;
            esrRequest.ExportFileType = ".pdf";
            esrRequest.ReportPrimaryKey = lngOrderID.ToString();
            esrRequest.OrderID = lngOrderID;
            esrRequest.CreditID = lngCreditID;
            esrRequest.Signature = bytSignature;
            esrRequest.AcceptedBy = strAcceptedBy;

            return await PostRequest(strUrl, "api/EmailInvoiceReport", esrRequest);
        }

        #endregion
    }
}
