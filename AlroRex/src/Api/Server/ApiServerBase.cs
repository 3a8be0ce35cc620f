/*
 * Hosts an OWIN Web API server with startup class T on a port supplied by the derived class
 * through ResolvePort. The constructor starts the server at once and keeps the handle in _server,
 * which Dispose releases. It binds to the loopback IP first; if that throws, it retries on
 * localhost and sets a registry flag so later instances go straight to localhost.
 */
using AlroRex.Settings;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using Owin;
using VellaRix;
using TordeNia;
using System;
using System.Net;
using System.Net.Http.Headers;
using System.Web.Http;
using System.Net.Http.Formatting;
using System.Net.NetworkInformation;

namespace AlroRex.Api.Server
{
    public abstract class ApiServerBase<T> : IDisposable
    {
        private bool disposedValue;
        private readonly IDisposable _server;
        internal readonly CoreSettings _settings;

        public abstract int ResolvePort();

        protected ApiServerBase(CoreSettings settings)
        {
            _settings = settings;
            const string localhost = "http://localhost";

            // Only the exact value "1" selects localhost; any other value takes the loopback-first
            // path.
            if(!RegistryHelper.GetRegistryValue("ConfigApiUseLocalhost").Equals("1"))
            {
                try
                {
                    _server = WebApp.Start<T>($"http://{IPAddress.Loopback}:{ResolvePort()}");
                }
                catch (Exception ex)
                {
                    Logger.WriteException($"Unable to start the API server on the loopback address. Another attempt will be made using localhost", ex);
                    // If this retry also throws, the exception leaves the constructor and the flag
                    // stays unset.
                    _server = WebApp.Start<T>($"{localhost}:{ResolvePort()}");
                    RegistryHelper.SetRegistryValue("ConfigApiUseLocalhost", "1");
                }
            }
            else
            {
                Logger.Write("Service is configured to use localhost for the Config API");
                _server = WebApp.Start<T>($"{localhost}:{ResolvePort()}");
            }

        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Disposing the handle from WebApp.Start stops the host and frees its port.
                    _server.Dispose();
                }
                
                // Set even when disposing is false, so later calls do nothing.
                disposedValue = true;
            }
        }

        public static bool PortInUse(int port)
        {
            var portInUse = false;

            try
            {
                var ipGlobalProperties = IPGlobalProperties.GetIPGlobalProperties();

                var tcpConnInfoArray = ipGlobalProperties.GetActiveTcpListeners();

                // Only the port number is compared, so a listener on any local address counts.
                foreach (var endPoint in tcpConnInfoArray)
                {
                    if (endPoint.Port == port)
                    {
                        portInUse = true;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteException($"Unable to determine if port {port} is in use", e);
                // A failed query reports the port as taken, so callers skip a port they cannot
                // check.
                portInUse = true;
            }

            return portInUse;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

    }
}
