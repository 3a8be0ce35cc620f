using System;

namespace AlroRex.Services
{
    /// <summary>
    /// A content root (Additional Content or Staged Content) that breaks the path policy of
    /// <see cref="ContentPathResolver"/>. It is an <see cref="ArgumentException"/>, so callers that
    /// handle bad path arguments handle it too.
    /// </summary>
    public class ContentRootPolicyException : ArgumentException
    {
        public ContentRootPolicyException(string message, string paramName)
            : base(message, paramName)
        {
        }

        public ContentRootPolicyException(string message, string paramName, Exception innerException)
            : base(message, paramName, innerException)
        {
        }
    }
}
