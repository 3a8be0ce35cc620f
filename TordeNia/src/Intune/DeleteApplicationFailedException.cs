/*
 * Exception for a failed app deletion whose Message joins the app id with the inner exception's
 * message.
 */
using System;

namespace TordeNia.Intune
{
    public class DeleteApplicationFailedException : Exception
    {
        public DeleteApplicationFailedException(string appId, Exception innerException)
        {
            AppId = appId;
            // Only the text is kept and the base class never receives the exception, so
            // InnerException stays null and innerException itself must be non-null.
            InnerMessage = innerException.Message;
        }

        public string AppId { get; private set; } = string.Empty;
        public string InnerMessage { get; private set; } = string.Empty;

        public override string Message => $"Unable to delete an Intune application: [{AppId}]. {InnerMessage}";
    }
}
