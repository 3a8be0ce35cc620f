// Stand-in written for this project for the OWIN self-host (namespace Microsoft.Owin.Hosting): a small
// working host on System.Net.HttpListener; not the vendor's code.
using Microsoft.Owin;
using Owin;
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Threading.Tasks;

namespace Microsoft.Owin.Hosting
{
    public static class WebApp
    {
        /// <summary>
        /// Listens on <paramref name="url"/>, lets a new <typeparamref name="TStartup"/> register its
        /// middleware through Configuration(IAppBuilder) and hands every request through that chain.
        /// Disposing the result stops listening.
        /// </summary>
        public static IDisposable Start<TStartup>(string url)
        {
            var configuration = typeof(TStartup).GetMethod("Configuration", new[] { typeof(IAppBuilder) })
                ?? throw new MissingMethodException(typeof(TStartup).FullName, "Configuration");
            var startup = Activator.CreateInstance(typeof(TStartup));
            return Start(url, builder => configuration.Invoke(startup, new object[] { builder }));
        }

        /// <summary>As <see cref="Start{TStartup}(string)"/>, with <paramref name="startup"/> registering the middleware.</summary>
        public static IDisposable Start(string url, Action<IAppBuilder> startup)
        {
            return Start(new StartOptions(url), startup);
        }

        /// <summary>As <see cref="Start(string, Action{IAppBuilder})"/>, listening on every one of <see cref="StartOptions.Urls"/>.</summary>
        public static IDisposable Start(StartOptions options, Action<IAppBuilder> startup)
        {
            var listener = new HttpListener();
            foreach (var url in options.Urls)
            {
                listener.Prefixes.Add(url.EndsWith("/") ? url : url + "/");
            }
            var builder = new AppBuilder();
            builder.Properties["System.Net.HttpListener"] = listener;
            startup(builder);

            ListenerHost host;
            try
            {
                listener.Start();
                host = new ListenerHost(listener, builder.Build());
            }
            catch (Exception)
            {
                listener.Close();
                throw;
            }
            host.Run();
            return host;
        }
    }

    internal sealed class AppBuilder : IAppBuilder
    {
        private readonly List<KeyValuePair<Type, object[]>> _middleware = new List<KeyValuePair<Type, object[]>>();

        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

        public IAppBuilder Use(object middleware, params object[] args)
        {
            var type = middleware as Type;
            if (type == null || !typeof(OwinMiddleware).IsAssignableFrom(type))
            {
                throw new NotSupportedException("Only OwinMiddleware types can be registered.");
            }
            _middleware.Add(new KeyValuePair<Type, object[]>(type, args ?? new object[0]));
            return this;
        }

        /// <summary>Creates the chain from the last registration backwards; its end answers 404.</summary>
        public List<OwinMiddleware> Build()
        {
            var chain = new List<OwinMiddleware> { new NotFoundMiddleware() };
            for (int i = _middleware.Count - 1; i >= 0; i--)
            {
                var ctorArgs = new object[_middleware[i].Value.Length + 1];
                ctorArgs[0] = chain[0];
                Array.Copy(_middleware[i].Value, 0, ctorArgs, 1, _middleware[i].Value.Length);
                chain.Insert(0, (OwinMiddleware)Activator.CreateInstance(_middleware[i].Key, ctorArgs));
            }
            return chain;
        }

        private sealed class NotFoundMiddleware : OwinMiddleware
        {
            public NotFoundMiddleware() : base(null) { }

            public override Task Invoke(IOwinContext context)
            {
                context.Response.StatusCode = 404;
                return Task.CompletedTask;
            }
        }
    }

    internal sealed class ListenerHost : IDisposable
    {
        private readonly HttpListener _listener;
        private readonly List<OwinMiddleware> _chain;
        private volatile bool _stopped;

        public ListenerHost(HttpListener listener, List<OwinMiddleware> chain)
        {
            _listener = listener;
            _chain = chain;
        }

        public async void Run()
        {
            while (!_stopped)
            {
                HttpListenerContext context;
                try
                {
                    context = await _listener.GetContextAsync().ConfigureAwait(false);
                }
                catch (Exception) when (_stopped)
                {
                    return;
                }
                catch (HttpListenerException)
                {
                    continue;
                }
                _ = Task.Run(() => HandleAsync(context));
            }
        }

        private async Task HandleAsync(HttpListenerContext listenerContext)
        {
            try
            {
                var context = new ListenerOwinContext(listenerContext);
                context.Environment["server.User"] = LocalWindowsSignIn.GetUser(_listener, listenerContext);
                await _chain[0].Invoke(context).ConfigureAwait(false);
            }
            catch (Exception)
            {
                try { listenerContext.Response.StatusCode = 500; } catch (Exception) { }
            }
            try { listenerContext.Response.Close(); } catch (Exception) { }
        }

        public void Dispose()
        {
            _stopped = true;
            _listener.Close();
            foreach (var middleware in _chain)
            {
                (middleware as IDisposable)?.Dispose();
            }
        }
    }

    internal sealed class ListenerOwinContext : IOwinContext, IOwinRequest, IOwinResponse, IHeaderDictionary
    {
        private readonly HttpListenerContext _context;

        public ListenerOwinContext(HttpListenerContext context)
        {
            _context = context;
            Environment["System.Net.HttpListenerContext"] = context;
        }

        public IDictionary<string, object> Environment { get; } = new Dictionary<string, object>();
        public IOwinRequest Request => this;
        public IOwinResponse Response => this;

        public string Scheme => _context.Request.Url.Scheme;
        public HostString Host => new HostString(_context.Request.Url.Authority);
        public PathString Path => new PathString(_context.Request.Url.AbsolutePath);
        public IHeaderDictionary Headers => this;
        public string RemoteIpAddress => _context.Request.RemoteEndPoint?.Address.ToString();

        public string Get(string key)
        {
            var values = _context.Request.Headers.GetValues(key);
            return values == null ? null : string.Join(",", values);
        }

        public int StatusCode
        {
            get => _context.Response.StatusCode;
            set => _context.Response.StatusCode = value;
        }

        public string ReasonPhrase
        {
            get => _context.Response.StatusDescription;
            set => _context.Response.StatusDescription = value;
        }

        public string ContentType
        {
            get => _context.Response.ContentType;
            set => _context.Response.ContentType = value;
        }

        public Task WriteAsync(string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            return _context.Response.OutputStream.WriteAsync(bytes, 0, bytes.Length);
        }
    }
}
