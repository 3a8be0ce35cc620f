// Stand-in written for this project for OWIN middleware and its request context (namespace Microsoft.Owin); not the vendor's code.
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Microsoft.Owin
{
    public abstract class OwinMiddleware
    {
        protected OwinMiddleware(OwinMiddleware next)
        {
            Next = next;
        }

        protected OwinMiddleware Next { get; set; }

        public abstract Task Invoke(IOwinContext context);
    }

    public interface IOwinContext
    {
        /// <summary>Host values; "System.Net.HttpListenerContext" holds the listener's request context, "server.User" the caller (null when anonymous).</summary>
        IDictionary<string, object> Environment { get; }
        IOwinRequest Request { get; }
        IOwinResponse Response { get; }
    }

    public interface IOwinRequest
    {
        string Scheme { get; }
        HostString Host { get; }
        PathString Path { get; }
        IHeaderDictionary Headers { get; }
        string RemoteIpAddress { get; }
    }

    public interface IOwinResponse
    {
        int StatusCode { get; set; }
        string ReasonPhrase { get; set; }
        string ContentType { get; set; }
        Task WriteAsync(string text);
    }

    public interface IHeaderDictionary
    {
        /// <summary>The header's values joined by commas, or null when it is absent.</summary>
        string Get(string key);
    }

    public struct HostString
    {
        public HostString(string value)
        {
            Value = value;
        }

        public string Value { get; }

        public override string ToString() => Value ?? string.Empty;
    }

    public struct PathString
    {
        public PathString(string value)
        {
            Value = value;
        }

        public string Value { get; }

        public override string ToString() => Value ?? string.Empty;
    }
}
