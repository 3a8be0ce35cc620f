// Stand-in written for this project for SignalR 2 server configuration and hub contexts
// (namespace Microsoft.AspNet.SignalR); not the vendor's code.
using System;
using System.Collections.Concurrent;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using Microsoft.AspNet.SignalR.Hubs;
using Microsoft.AspNet.SignalR.Infrastructure;

namespace Microsoft.AspNet.SignalR
{
    public static class GlobalHost
    {
        public static HostConfiguration Configuration { get; } = new HostConfiguration();

        /// <summary>Creates hubs: a type registered here first, else its parameterless constructor.</summary>
        public static IDependencyResolver DependencyResolver { get; set; } = new DefaultDependencyResolver();

        public static IConnectionManager ConnectionManager { get; } = new ConnectionManager();
    }

    public class HostConfiguration
    {
        /// <summary>How long a long-polling request is held open when there is nothing to send.</summary>
        public TimeSpan ConnectionTimeout { get; set; } = TimeSpan.FromSeconds(110);

        /// <summary>How long a connection without a transport request stays before it counts as gone.</summary>
        public TimeSpan DisconnectTimeout { get; set; } = TimeSpan.FromSeconds(30);

        /// <summary>Interval of keep-alive messages on a streaming transport.</summary>
        public TimeSpan KeepAlive { get; set; } = TimeSpan.FromSeconds(10);
    }

    public class HubConfiguration
    {
        /// <summary>When false, a failed hub call tells the client only which method failed.</summary>
        public bool EnableDetailedErrors { get; set; }

        /// <summary>JSONP is not served; the value is kept for the callers.</summary>
        public bool EnableJSONP { get; set; }
    }

    public interface IHubContext<T>
    {
        IHubConnectionContext<T> Clients { get; }
    }

    public interface IDependencyResolver
    {
        object GetService(Type serviceType);

        void Register(Type serviceType, Func<object> activator);
    }

    public class DefaultDependencyResolver : IDependencyResolver
    {
        private readonly ConcurrentDictionary<Type, Func<object>> _activators = new ConcurrentDictionary<Type, Func<object>>();

        public object GetService(Type serviceType)
        {
            return _activators.TryGetValue(serviceType, out var activator) ? activator() : null;
        }

        public void Register(Type serviceType, Func<object> activator)
        {
            _activators[serviceType] = activator;
        }
    }
}

namespace Microsoft.AspNet.SignalR.Hubs
{
    /// <summary>The clients of one hub.</summary>
    public interface IHubConnectionContext<T>
    {
        /// <summary>Every connection subscribed to the hub; each method called on it is sent to them.</summary>
        T All { get; }
    }
}

namespace Microsoft.AspNet.SignalR.Infrastructure
{
    public interface IConnectionManager
    {
        IHubContext<TClient> GetHubContext<THub, TClient>() where THub : Hub where TClient : class;
    }

    internal sealed class ConnectionManager : IConnectionManager
    {
        public IHubContext<TClient> GetHubContext<THub, TClient>() where THub : Hub where TClient : class
        {
            return new HubContext<TClient>(typeof(THub).Name);
        }

        private sealed class HubContext<TClient> : IHubContext<TClient>, IHubConnectionContext<TClient> where TClient : class
        {
            public HubContext(string hubName)
            {
                All = (TClient)new BroadcastProxy(typeof(TClient), hubName).GetTransparentProxy();
            }

            public IHubConnectionContext<TClient> Clients => this;

            public TClient All { get; }
        }

        /// <summary>Turns each call on the client interface into a message to all of the hub's connections.</summary>
        private sealed class BroadcastProxy : RealProxy
        {
            private readonly string _hubName;

            public BroadcastProxy(Type clientType, string hubName) : base(clientType)
            {
                _hubName = hubName;
            }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                HubDispatcher.Broadcast(_hubName, call.MethodName, call.Args);
                var returnType = ((System.Reflection.MethodInfo)call.MethodBase).ReturnType;
                var result = typeof(System.Threading.Tasks.Task).IsAssignableFrom(returnType) ? System.Threading.Tasks.Task.CompletedTask : null;
                return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
            }
        }
    }
}
