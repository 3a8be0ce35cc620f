using System;

namespace AlroRex.Exceptions
{
    /// <summary>
    /// A failure of a call to the vendor cloud or of the legacy configuration API server.
    /// </summary>
    public class CloudApiException : Exception
    {
        public CloudApiException(string message) : base(message) { }
    }
}
