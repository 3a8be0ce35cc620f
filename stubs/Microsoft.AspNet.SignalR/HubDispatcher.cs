// Stand-in written for this project for the SignalR 2 server's connections and hub dispatch; not the vendor's code.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.AspNet.SignalR
{
    /// <summary>One client connection: its hubs and the messages not yet handed to a transport.</summary>
    internal sealed class HubConnectionState
    {
        private readonly List<string> _pending = new List<string>();
        private long _lastId;

        public HubConnectionState(string connectionId, string token, IPrincipal user)
        {
            ConnectionId = connectionId;
            Token = token;
            User = user;
            LastSeen = DateTime.UtcNow;
        }

        public string ConnectionId { get; }
        public string Token { get; }
        public IPrincipal User { get; set; }
        public string[] Hubs { get; set; } = new string[0];
        public bool Connected { get; set; }
        public int ActiveRequests;
        public DateTime LastSeen { get; set; }
        public SemaphoreSlim Signal { get; } = new SemaphoreSlim(0);

        public void Enqueue(string message)
        {
            lock (_pending)
            {
                _pending.Add(message);
            }
            Signal.Release();
        }

        /// <summary>Takes the waiting messages; <paramref name="cursor"/> names the last one taken.</summary>
        public List<string> TakeAll(out string cursor)
        {
            lock (_pending)
            {
                var taken = new List<string>(_pending);
                _pending.Clear();
                _lastId += taken.Count;
                cursor = _lastId.ToString();
                return taken;
            }
        }
    }

    internal static class HubDispatcher
    {
        internal static readonly ConcurrentDictionary<string, HubConnectionState> Connections = new ConcurrentDictionary<string, HubConnectionState>();

        private static readonly JsonSerializer Serializer = JsonSerializer.CreateDefault();
        private static Dictionary<string, Type> _hubTypes;

        public static void Broadcast(string hubName, string method, object[] args)
        {
            var message = JsonConvert.SerializeObject(new { H = hubName, M = method, A = args ?? new object[0] });
            foreach (var connection in Connections.Values)
            {
                if (connection.Connected && connection.Hubs.Contains(hubName, StringComparer.OrdinalIgnoreCase))
                {
                    connection.Enqueue(message);
                }
            }
        }

        public static Type FindHub(string name)
        {
            if (_hubTypes == null)
            {
                var found = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
                foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic))
                {
                    Type[] types;
                    try { types = assembly.GetTypes(); }
                    catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
                    foreach (var type in types.Where(t => typeof(Hub).IsAssignableFrom(t) && !t.IsAbstract))
                    {
                        found[type.Name] = type;
                    }
                }
                _hubTypes = found;
            }
            return name != null && _hubTypes.TryGetValue(name, out var hubType) ? hubType : null;
        }

        private static Hub CreateHub(Type hubType, HubConnectionState connection)
        {
            var hub = (Hub)(GlobalHost.DependencyResolver.GetService(hubType) ?? Activator.CreateInstance(hubType));
            hub.Context = new HubCallerContext(connection.ConnectionId, connection.User);
            return hub;
        }

        /// <summary>Runs OnConnected or OnDisconnected on each hub of the connection.</summary>
        public static async Task NotifyAsync(HubConnectionState connection, Func<Hub, Task> notice)
        {
            foreach (var hubType in connection.Hubs.Select(FindHub).Where(t => t != null))
            {
                try
                {
                    using (var hub = CreateHub(hubType, connection))
                    {
                        await notice(hub).ConfigureAwait(false);
                    }
                }
                catch (Exception)
                {
                    // A failing notice leaves the connection and the other hubs as they are.
                }
            }
        }

        /// <summary>Runs a client's call {"H":hub,"M":method,"A":[args],"I":id} and returns the answer.</summary>
        public static async Task<string> InvokeAsync(HubConnectionState connection, string data, HubConfiguration configuration)
        {
            var call = JObject.Parse(data);
            var hubName = (string)call["H"];
            var methodName = (string)call["M"];
            var args = call["A"] as JArray ?? new JArray();
            var id = (string)call["I"];
            try
            {
                var hubType = FindHub(hubName) ?? throw new HubException("'" + hubName + "' Hub could not be resolved.");
                var method = hubType.GetMethods(BindingFlags.Public | BindingFlags.Instance)
                    .FirstOrDefault(m => m.GetBaseDefinition().DeclaringType != typeof(Hub) && m.DeclaringType != typeof(object)
                        && !m.IsSpecialName && m.Name.Equals(methodName, StringComparison.OrdinalIgnoreCase)
                        && m.GetParameters().Length == args.Count)
                    ?? throw new HubException("'" + methodName + "' method could not be resolved on hub '" + hubName + "'.");
                var parameters = method.GetParameters();
                var values = new object[parameters.Length];
                for (int i = 0; i < parameters.Length; i++)
                {
                    values[i] = args[i].ToObject(parameters[i].ParameterType, Serializer);
                }

                object result;
                using (var hub = CreateHub(hubType, connection))
                {
                    try
                    {
                        result = method.Invoke(hub, values);
                    }
                    catch (TargetInvocationException e)
                    {
                        throw e.InnerException;
                    }
                    if (result is Task task)
                    {
                        await task.ConfigureAwait(false);
                        result = task.GetType().IsGenericType ? task.GetType().GetProperty("Result").GetValue(task) : null;
                    }
                }
                return method.ReturnType == typeof(void) || method.ReturnType == typeof(Task)
                    ? JsonConvert.SerializeObject(new { I = id })
                    : JsonConvert.SerializeObject(new { I = id, R = result });
            }
            catch (HubException e)
            {
                return JsonConvert.SerializeObject(new { I = id, E = e.Message, H = true });
            }
            catch (Exception e)
            {
                var error = configuration.EnableDetailedErrors
                    ? e.Message
                    : "There was an error invoking Hub method '" + hubName + "." + methodName + "'.";
                return JsonConvert.SerializeObject(new { I = id, E = error });
            }
        }
    }
}
