// Stand-in written for this project for the SignalR 2 server's OWIN endpoint (MapSignalR in namespace Owin):
// negotiate, connect/reconnect over server-sent events or long polling, start, send, poll and abort;
// not the vendor's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR;
using Microsoft.Owin;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Owin
{
    public static class SignalRAppBuilderExtensions
    {
        /// <summary>Serves the hubs under <paramref name="path"/>; other requests go on down the chain.</summary>
        public static IAppBuilder MapSignalR(this IAppBuilder builder, string path, HubConfiguration configuration)
        {
            return builder.Use(typeof(SignalRMiddleware), path, configuration);
        }
    }

    internal sealed class SignalRMiddleware : OwinMiddleware, IDisposable
    {
        private readonly string _path;
        private readonly HubConfiguration _configuration;
        private readonly Timer _sweeper;
        private readonly CancellationTokenSource _stopping = new CancellationTokenSource();

        public SignalRMiddleware(OwinMiddleware next, string path, HubConfiguration configuration) : base(next)
        {
            _path = "/" + path.Trim('/');
            _configuration = configuration ?? new HubConfiguration();
            _sweeper = new Timer(_ => Sweep(), null, 1000, 1000);
        }

        public override Task Invoke(IOwinContext context)
        {
            var path = context.Request.Path.Value ?? string.Empty;
            if (!path.StartsWith(_path + "/", StringComparison.OrdinalIgnoreCase))
            {
                return Next.Invoke(context);
            }
            var http = (HttpListenerContext)context.Environment["System.Net.HttpListenerContext"];
            return HandleAsync(http, context.Environment["server.User"] as IPrincipal, path.Substring(_path.Length + 1).ToLowerInvariant());
        }

        private async Task HandleAsync(HttpListenerContext http, IPrincipal user, string action)
        {
            var query = http.Request.QueryString;
            if (action == "negotiate")
            {
                var negotiated = new HubConnectionState(Guid.NewGuid().ToString(), Guid.NewGuid().ToString("N"), user);
                HubDispatcher.Connections[negotiated.Token] = negotiated;
                var configuration = GlobalHost.Configuration;
                await WriteJsonAsync(http, new
                {
                    Url = _path,
                    ConnectionToken = negotiated.Token,
                    ConnectionId = negotiated.ConnectionId,
                    KeepAliveTimeout = configuration.KeepAlive.TotalSeconds * 2,
                    DisconnectTimeout = configuration.DisconnectTimeout.TotalSeconds,
                    ConnectionTimeout = configuration.ConnectionTimeout.TotalSeconds,
                    TryWebSockets = false,
                    ProtocolVersion = query["clientProtocol"] ?? "1.5",
                    TransportConnectTimeout = 5.0,
                    LongPollDelay = 0.0,
                }).ConfigureAwait(false);
                return;
            }

            var token = query["connectionToken"];
            if (token == null || !HubDispatcher.Connections.TryGetValue(token, out var connection))
            {
                http.Response.StatusCode = 400;
                return;
            }
            connection.LastSeen = DateTime.UtcNow;
            var form = http.Request.HasEntityBody ? ReadForm(http.Request) : new Dictionary<string, string>();
            var sse = "serverSentEvents".Equals(query["transport"], StringComparison.OrdinalIgnoreCase);
            switch (action)
            {
                case "connect":
                case "reconnect":
                    bool first = action == "connect" && !connection.Connected;
                    if (first)
                    {
                        connection.Hubs = ParseHubNames(query["connectionData"]);
                        connection.User = user ?? connection.User;
                        connection.Connected = true;
                        await HubDispatcher.NotifyAsync(connection, hub => hub.OnConnected()).ConfigureAwait(false);
                    }
                    if (sse)
                    {
                        await StreamAsync(http, connection, first).ConfigureAwait(false);
                    }
                    else if (first)
                    {
                        await WriteJsonAsync(http, new { C = "0", S = 1, M = new object[0] }).ConfigureAwait(false);
                    }
                    else
                    {
                        await PollAsync(http, connection).ConfigureAwait(false);
                    }
                    return;
                case "poll":
                    await PollAsync(http, connection).ConfigureAwait(false);
                    return;
                case "start":
                    await WriteJsonAsync(http, new { Response = "started" }).ConfigureAwait(false);
                    return;
                case "send":
                    form.TryGetValue("data", out var data);
                    var answer = await HubDispatcher.InvokeAsync(connection, data ?? "{}", _configuration).ConfigureAwait(false);
                    await WriteTextAsync(http, "application/json; charset=UTF-8", answer).ConfigureAwait(false);
                    return;
                case "abort":
                    if (HubDispatcher.Connections.TryRemove(token, out _) && connection.Connected)
                    {
                        connection.Signal.Release();
                        await HubDispatcher.NotifyAsync(connection, hub => hub.OnDisconnected(true)).ConfigureAwait(false);
                    }
                    return;
                default:
                    http.Response.StatusCode = 404;
                    return;
            }
        }

        /// <summary>Holds the request until messages wait or the connection timeout passes.</summary>
        private async Task PollAsync(HttpListenerContext http, HubConnectionState connection)
        {
            Interlocked.Increment(ref connection.ActiveRequests);
            try
            {
                var deadline = DateTime.UtcNow + GlobalHost.Configuration.ConnectionTimeout;
                List<string> messages;
                string cursor;
                while ((messages = connection.TakeAll(out cursor)).Count == 0
                    && DateTime.UtcNow < deadline && IsOpen(connection))
                {
                    await Wait(connection, deadline - DateTime.UtcNow).ConfigureAwait(false);
                }
                await WriteTextAsync(http, "application/json; charset=UTF-8", Envelope(cursor, messages, false)).ConfigureAwait(false);
            }
            finally
            {
                connection.LastSeen = DateTime.UtcNow;
                Interlocked.Decrement(ref connection.ActiveRequests);
            }
        }

        /// <summary>Keeps a server-sent-events stream open, writing messages and keep-alives, until a write fails.</summary>
        private async Task StreamAsync(HttpListenerContext http, HubConnectionState connection, bool initialize)
        {
            Interlocked.Increment(ref connection.ActiveRequests);
            try
            {
                http.Response.ContentType = "text/event-stream";
                http.Response.SendChunked = true;
                var output = http.Response.OutputStream;
                await WriteEventAsync(output, "initialized").ConfigureAwait(false);
                if (initialize)
                {
                    await WriteEventAsync(output, Envelope("0", new List<string>(), true)).ConfigureAwait(false);
                }
                while (IsOpen(connection))
                {
                    var messages = connection.TakeAll(out var cursor);
                    if (messages.Count > 0)
                    {
                        await WriteEventAsync(output, Envelope(cursor, messages, false)).ConfigureAwait(false);
                    }
                    else if (!await Wait(connection, GlobalHost.Configuration.KeepAlive).ConfigureAwait(false))
                    {
                        await WriteEventAsync(output, "{}").ConfigureAwait(false);
                    }
                    connection.LastSeen = DateTime.UtcNow;
                }
            }
            catch (Exception)
            {
                // The client went away; the connection now waits for a reconnect or the disconnect timeout.
            }
            finally
            {
                connection.LastSeen = DateTime.UtcNow;
                Interlocked.Decrement(ref connection.ActiveRequests);
            }
        }

        private bool IsOpen(HubConnectionState connection)
        {
            return !_stopping.IsCancellationRequested && HubDispatcher.Connections.ContainsKey(connection.Token);
        }

        private async Task<bool> Wait(HubConnectionState connection, TimeSpan timeout)
        {
            try
            {
                return await connection.Signal.WaitAsync(timeout < TimeSpan.Zero ? TimeSpan.Zero : timeout, _stopping.Token).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                return false;
            }
        }

        /// <summary>Drops connections with no transport request for the disconnect timeout.</summary>
        private void Sweep()
        {
            var limit = DateTime.UtcNow - GlobalHost.Configuration.DisconnectTimeout;
            foreach (var entry in HubDispatcher.Connections)
            {
                var connection = entry.Value;
                if (Volatile.Read(ref connection.ActiveRequests) == 0 && connection.LastSeen < limit
                    && HubDispatcher.Connections.TryRemove(entry.Key, out _) && connection.Connected)
                {
                    _ = HubDispatcher.NotifyAsync(connection, hub => hub.OnDisconnected(false));
                }
            }
        }

        private static string Envelope(string cursor, List<string> messages, bool initialized)
        {
            var envelope = new JObject { ["C"] = cursor, ["M"] = new JArray(messages.Select(JToken.Parse)) };
            if (initialized)
            {
                envelope["S"] = 1;
            }
            return envelope.ToString(Formatting.None);
        }

        private static string[] ParseHubNames(string connectionData)
        {
            if (string.IsNullOrEmpty(connectionData))
            {
                return new string[0];
            }
            return JArray.Parse(connectionData).OfType<JObject>()
                .Select(hub => (string)hub.GetValue("name", StringComparison.OrdinalIgnoreCase))
                .Where(name => name != null).ToArray();
        }

        private static Dictionary<string, string> ReadForm(HttpListenerRequest request)
        {
            string body;
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            var form = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var pair in body.Split('&'))
            {
                var split = pair.IndexOf('=');
                if (split > 0)
                {
                    form[WebUtility.UrlDecode(pair.Substring(0, split))] = WebUtility.UrlDecode(pair.Substring(split + 1));
                }
            }
            return form;
        }

        private static async Task WriteEventAsync(Stream output, string data)
        {
            var bytes = Encoding.UTF8.GetBytes("data: " + data + "\n\n");
            await output.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(false);
            await output.FlushAsync().ConfigureAwait(false);
        }

        private static Task WriteJsonAsync(HttpListenerContext http, object value)
        {
            return WriteTextAsync(http, "application/json; charset=UTF-8", JsonConvert.SerializeObject(value));
        }

        private static Task WriteTextAsync(HttpListenerContext http, string contentType, string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            http.Response.ContentType = contentType;
            http.Response.ContentLength64 = bytes.Length;
            return http.Response.OutputStream.WriteAsync(bytes, 0, bytes.Length);
        }

        public void Dispose()
        {
            _stopping.Cancel();
            _sweeper.Dispose();
            HubDispatcher.Connections.Clear();
        }
    }
}
