/*
 * Exception for a failed content version deletion. Message is built from the content version id,
 * the app id and the inner exception's message.
 */
using System;

namespace TordeNia.Intune
{
    public class DeleteContentVersionFailedException : Exception
    {
        /// <summary>
        ///     Constructor
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="contentVersionId"></param>
        /// <param name="innerException"></param>
        public DeleteContentVersionFailedException(string appId, string contentVersionId, Exception innerException)
        {
            AppId = appId;
            ContentVersionId = contentVersionId;
            // Only the message text is kept and the base class never receives the exception, so
            // innerException must be non-null and InnerException stays null.
            InnerMessage = innerException.Message;
        }

        public string AppId { get; private set; } = string.Empty;
        public string ContentVersionId { get; private set; } = string.Empty;
        /// <summary>
        /// For app a1, version 3 and inner message Timeout, Message reads: Unable to delete an
        /// Intune ContentVersion: [3] for AppId: [a1]. Timeout
        /// </summary>
        public string InnerMessage { get; private set; } = string.Empty;

        /// <summary>
        ///     The exception message.
        /// </summary>
        public override string Message =>
            $"Unable to delete an Intune ContentVersion: [{ContentVersionId}] for AppId: [{AppId}]. {InnerMessage}";
    }
}
