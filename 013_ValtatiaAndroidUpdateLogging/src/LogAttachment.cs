/*
 * A named byte payload that the platform logger serializes into the upload alongside the log text.
 */
namespace Valtatia.AndroidUpdate.Logging {
    public class LogAttachment {
        public string FileName { get; set; }
        public byte[] Data { get; set; }

        public LogAttachment () { }

        public LogAttachment (string strFileName, byte[] abytData) {
            FileName = strFileName;
            Data = abytData;
        }
    }
}
