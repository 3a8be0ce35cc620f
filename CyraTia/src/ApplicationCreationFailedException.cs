/*
 * Exception raised when creating an Intune application fails. Its Message joins the application id
 * with the inner exception's message, which is captured when the exception is constructed.
 */
using System;

namespace CyraTia
{
    public class ApplicationCreationFailedException : Exception
    {
        public string AppId { get; private set; } = string.Empty;

        public string InnerMessage { get; private set; } = string.Empty;

        public override string Message
        {
            get
            {
                return $"Unable to create an Intune application: [{AppId}]. {InnerMessage}";
            }
        }

        public ApplicationCreationFailedException(string appId, Exception innerException)
        {
            this.AppId = appId;
            // Only the inner message text is kept. The inner exception is not passed to the base
            // constructor, so InnerException stays null, and a null innerException throws
            // NullReferenceException here.
            this.InnerMessage = innerException.Message;
        }
    }
}
