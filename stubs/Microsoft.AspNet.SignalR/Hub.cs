// Stand-in written for this project for SignalR 2 server hubs (namespace Microsoft.AspNet.SignalR); not the vendor's code.
using System;
using System.Security.Principal;
using System.Threading.Tasks;

namespace Microsoft.AspNet.SignalR
{
    /// <summary>
    /// A hub: clients call its public methods by name. A new instance serves each call and each
    /// connect or disconnect notice.
    /// </summary>
    public abstract class Hub : IDisposable
    {
        public HubCallerContext Context { get; set; }

        public virtual Task OnConnected() => Task.CompletedTask;

        public virtual Task OnDisconnected(bool stopCalled) => Task.CompletedTask;

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }

    /// <summary>A hub whose clients implement <typeparamref name="T"/>.</summary>
    public abstract class Hub<T> : Hub where T : class
    {
    }

    /// <summary>The connection that a hub call came from.</summary>
    public class HubCallerContext
    {
        public HubCallerContext(string connectionId, IPrincipal user)
        {
            ConnectionId = connectionId;
            User = user;
        }

        public string ConnectionId { get; }

        public IPrincipal User { get; }
    }

    /// <summary>Its message reaches the calling client even when detailed errors are off.</summary>
    [Serializable]
    public class HubException : Exception
    {
        public HubException(string message) : base(message)
        {
        }
    }
}
