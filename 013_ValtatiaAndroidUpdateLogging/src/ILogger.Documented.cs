using Newtonsoft.Json;

namespace Valtatia.AndroidUpdate.Logging
{
    /// <summary>
    /// Each platform supplies its own implementation, and the shared logger core calls it through
    /// this interface.
    /// </summary>
    internal interface ILogger
    {
        /// <summary>Initializes platform specific tasks for the Logger core.</summary>
        void PlatformInit();

        /// <summary>Uploads the log.</summary>
        /// <param name="alaAttachments">One or more attachments.</param>
        void PlatformUploadLog(LogAttachment[] alaAttachments);
    }
}
