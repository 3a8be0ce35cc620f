// Stand-in written for this project for the OWIN application builder (namespace Owin); not the vendor's code.
using System;
using System.Collections.Generic;

namespace Owin
{
    /// <summary>Collects the middleware that a startup class registers, in order.</summary>
    public interface IAppBuilder
    {
        /// <summary>Host values; "System.Net.HttpListener" holds the listener before it starts.</summary>
        IDictionary<string, object> Properties { get; }

        /// <summary>
        /// Registers a middleware type deriving from Microsoft.Owin.OwinMiddleware. It is created
        /// with the next middleware followed by <paramref name="args"/>.
        /// </summary>
        IAppBuilder Use(object middleware, params object[] args);
    }
}
