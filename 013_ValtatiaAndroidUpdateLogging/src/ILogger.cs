/*
 * Platform hooks that Log calls for one-time setup and for uploading the log with attachments.
 */
namespace Valtatia.AndroidUpdate.Logging {
    interface ILogger {
        void PlatformInit ();

        void PlatformUploadLog (LogAttachment[] alaAttachments);
    }
}
