using System;
using System.Diagnostics;
using System.Net;
using System.Reflection;
using Microsoft.Win32;
using AlroRex.Settings;
using VellaRix;
using TorvaVel.Properties;

namespace TorvaVel
{
    /// <summary>
    ///     Shared helpers for web connections: timeout, proxy and user agent.
    /// </summary>
    internal static class Common
    {
        /// <summary>
        ///     The user agent string with which this package interacts with the web
        /// </summary>
        public const string _httpUserAgent = "RallaTix Publishing Service";

        /// <summary>
        ///     Gets the download timeout value from the registry
        /// </summary>
        /// <returns></returns>
        internal static int GetDownloadTimeoutValue()
        {
            // Kept when the key or value is missing or unreadable, because any exception below
            // leaves it untouched.
            var timeout = 100000; //default value: 100 seconds

            // The registry value is read as seconds; a missing value reads as 100, giving 100 *
            // 1000 = 100000 ms.
            try
            {
                //it should give back a value in second, multiply by 1000 to convert in ms
                timeout = (int) Registry.LocalMachine.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", false)
                              .GetValue("DownloadTimeout", 100)*1000;
            }
            catch (Exception)
            {
            }

            return timeout;
        }

        /// <summary>
        ///     Get the proxy to use for any HTTP or HTTPS connection, based on the setting value.
        /// </summary>
        /// <param name="settings"></param>
        /// <returns></returns>
        internal static IWebProxy GetProxy(CoreSettings settings)
        {
            try
            {
                Logger.Write(Resources.Debug_GetProxyFromSettings, Logger.Severity.Debug);
                WebProxy proxy = null;
                // With NoProxy the result is null, the same as when building the proxy fails.
                if (settings.ProxyMethod == PelbeFen.Enums.ProxyMethods.NoProxy)
                {
                    Logger.Write(Resources.Debug_NoProxyWillBeUse, Logger.Severity.Debug);
                    return proxy;
                }

                proxy = new WebProxy(settings.ProxyUrl, settings.ProxyPort);

                // Only ProxyWithAuth sends the stored login and password; every other non-NoProxy
                // method uses the process's default credentials.
                if (settings.ProxyMethod == PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithAuth)
                {
                    Logger.Write(Resources.Debug_ProxyWithAuthWillBeUse , Logger.Severity.Debug);

                    proxy.UseDefaultCredentials = false;
                    var credentials = new NetworkCredential(settings.ProxyLogin, settings.ProxyPassword);
                    proxy.Credentials = credentials;
                }
                else
                {
                    Logger.Write(Resources.Debug_ProxyWithoutAuthWillBeUse, Logger.Severity.Debug);
                    proxy.UseDefaultCredentials = true;
                }

                return proxy;
            }
            catch (Exception e)
            {
                Logger.Write(Resources.Err_GettingProxy + " " + e.Message, Logger.Severity.Errors);
            }

            // Any error building the proxy falls back to null after being logged.
            return null;
        }

        /// <summary>
        ///     returns the user agent string to use for HTTP or HTTPS connection
        /// </summary>
        /// <returns></returns>
        internal static string GetUserAgent()
        {
            // The assembly version is appended directly after the constant text.
            return _httpUserAgent + Assembly.GetExecutingAssembly().GetName().Version;
        }
    }
}
