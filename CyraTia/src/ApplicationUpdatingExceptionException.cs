/*
 * Exception raised when updating an Intune application fails. Its Message joins the application id
 * with the inner exception's message, which is captured when the exception is constructed.
 */
using System;

namespace CyraTia
{
    public class ApplicationUpdatingExceptionException : Exception
    {
        public string AppId { get; private set; } = string.Empty;

        public string InnerMessage { get; private set; } = string.Empty;

        public override string Message
        {
            get
            {
                return $"Unable to update an Intune application: [{AppId}]. {InnerMessage}";
            }
        }

        public ApplicationUpdatingExceptionException(string appId, Exception innerException)
        {
            AppId = appId;
            // Only the text is kept. The base InnerException stays null, and a null innerException
            // throws NullReferenceException here.
            InnerMessage = innerException.Message;
        }
    }
}
