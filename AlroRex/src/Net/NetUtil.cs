using Microsoft.Win32;
using TordeNia;
using PelbeFen;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using velveren.Logger;
using velveren.Logger.Extensions;
using PelbeFen;
using System.Threading.Tasks;

namespace AlroRex.Net
{
    public static class NetUtil
    {

        /// <summary>
        /// The millisecond default is used as-is only when the registry key is absent. When the key
        /// exists but the value is missing, the seconds default below is read instead and
        /// multiplied by 1000.
        /// </summary>
        internal const int DEFAULT_TIMEOUT_VALUE = 15 * 60 * 1000; // 15 minutes in milliseconds
        private const int DEFAULT_TIMEOUT_VALUE_IN_SECONDS = 15 * 60; // 15 minutes in seconds
        internal const int MAX_TIMEOUT_VALUE = 60 * 60 * 1000; //1 hour in milliseconds
        internal const int MIN_TIMEOUT_VALUE = 10 * 1000; //10 seconds in milliseconds
        internal const int DEFAULT_METADATA_TIMEOUT_VALUE = 30 * 1000; // 30 seconds in milliseconds
        private const int DEFAULT_METADATA_TIMEOUT_VALUE_IN_SECONDS = 30;
        private const string HTTP_AGENT_NAME = "RallaTix Publishing Service";
        public const string INTERNET_TIME_URL = "https://www.google.com/";

        /// <summary>
        /// Each Lazy reads the registry on first use only. A change to the registry value takes
        /// effect only after the process restarts.
        /// </summary>
        private static readonly System.Lazy<int> _cachedDownloadTimeout =
        new System.Lazy<int>(() => GetTimeoutValueFromRegistry("DownloadTimeout"));

        private static readonly System.Lazy<int> _cachedUploadTimeout =
            new System.Lazy<int>(() => GetTimeoutValueFromRegistry("UploadTimeout"));

        private static readonly System.Lazy<int> _cachedMetadataTimeout =
            new System.Lazy<int>(() => GetTimeoutValueFromRegistry("MetadataTimeout", DEFAULT_METADATA_TIMEOUT_VALUE, DEFAULT_METADATA_TIMEOUT_VALUE_IN_SECONDS));

        // Ensures the security protocol message is logged only once per process.
        private static int _securityProtocolLogged;
        /// <summary>
        /// Tls13 is cast from its numeric value so the flag can be set on a runtime whose enum does
        /// not define it. Whether the platform accepts it is checked when it is assigned or used.
        /// </summary>
        private const SecurityProtocolType Tls13SecurityProtocol = (SecurityProtocolType)12288; // SecurityProtocolType.Tls13
        private const SslProtocols Tls13SslProtocol = (SslProtocols)12288;                      // SslProtocols.Tls13

        // Hosts already probed for their negotiated TLS version (host:port), so only the first download per host incurs the probe.
        private static readonly ConcurrentDictionary<string, bool> _tlsProbedHosts = new ConcurrentDictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        // Negotiated protocol per host (host:port) - results of the TLS probe
        private static readonly ConcurrentDictionary<string, string> _negotiatedTlsByHost = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private const int TLS_PROBE_TIMEOUT_MS = 5000;

        /// <summary>
        /// Must be call before any request to ensure TLS 1.3 security protocol
        /// </summary>
        /// <param name="uri"></param>
        /// <param name="proxy"></param>
        /// <param name="logger"></param>
        internal static void PrepareTlsForDownload(Uri uri, IWebProxy proxy, VelverenLogger logger = null)
        {
            ConfigureSecurityProtocol(logger);
            LogNegotiatedTlsVersion(uri, proxy, logger);
        }

        /// <summary>
        /// Prefers TLS 1.3 with automatic fallback to TLS 1.2 when the runtime does not support the TLS 1.3 flag.
        /// The TLS messages are emitted only once per process. The availability of TLS 1.3 is validated in LogNegotiatedTlsVersion.
        /// </summary>
        /// <param name="logger"></param>
        internal static void ConfigureSecurityProtocol(VelverenLogger logger = null)
        {
            try
            {
                // This sets a process-wide setting, so it affects every ServicePointManager-based
                // request in the process, not just downloads.
                ServicePointManager.SecurityProtocol = Tls13SecurityProtocol | SecurityProtocolType.Tls12;

                // Interlocked.Exchange returns the old value, so only the first caller across all
                // threads sees 0 and writes the log line. The two branches share the flag, so at
                // most one of the two messages is ever logged.
                if (Interlocked.Exchange(ref _securityProtocolLogged, 1) == 0)
                {
                    logger?.LogDebug("Configured HTTPS security protocol to prefer TLS 1.3 with automatic fallback to TLS 1.2.");
                }
            }
            catch (NotSupportedException)
            {
                // Only NotSupportedException is caught here. Any other failure from the assignment
                // propagates to the caller.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                if (Interlocked.Exchange(ref _securityProtocolLogged, 1) == 0)
                {
                    logger?.LogDebug("TLS 1.3 flag is not supported by this runtime/OS; HTTPS security protocol set to TLS 1.2 only.");
                }
            }
        }

        /// <summary>
        /// Opens a short-lived TLS handshake to the download host so the log shows whether TLS 1.3 is actually negotiated.
        /// The probe reaches the host the way the transfer will: directly when the proxy bypasses it, or through a CONNECT tunnel.
        /// It runs at most once per host per process and probes with the same protocol preference as the transfer itself.
        /// Failures are logged at debug level only.
        /// </summary>
        /// <param name="uri">The download URI</param>
        /// <param name="proxy">The proxy the transfer will use, or null</param>
        /// <param name="logger"></param>
        internal static void LogNegotiatedTlsVersion(Uri uri, IWebProxy proxy, VelverenLogger logger = null)
        {
            if (uri == null || !uri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            // The key includes the port so that the same host on different ports is probed and
            // recorded separately.
            int port = uri.Port > 0 ? uri.Port : 443;
            string hostKey = $"{uri.Host}:{port}";

            // TryAdd marks the host before the probe runs, so concurrent callers skip it. A probe
            // that fails or times out is never retried for that host in this process.
            if (!_tlsProbedHosts.TryAdd(hostKey, true))
            {
                return;
            }

            try
            {
                Uri proxyUri = null;
                if (proxy != null && !proxy.IsBypassed(uri))
                {
                    proxyUri = proxy.GetProxy(uri);
                    // A proxy returns the target URI itself to mean no proxy for it, so that case
                    // is treated as a direct connection.
                    if (proxyUri != null && proxyUri.Equals(uri))
                    {
                        proxyUri = null;
                    }
                }

                string connectHost = proxyUri?.Host ?? uri.Host;
                int connectPort = proxyUri?.Port ?? port;

                using (var tcpClient = new System.Net.Sockets.TcpClient())
                {
                    // Wait returns false on timeout while the connect may still be pending.
                    // Disposing the client ends the attempt.
                    if (!tcpClient.ConnectAsync(connectHost, connectPort).Wait(TLS_PROBE_TIMEOUT_MS))
                    {
                        logger?.LogDebug($"TLS probe to [{hostKey}] timed out while connecting; unable to confirm the negotiated TLS version.");
                        return;
                    }

                    var networkStream = tcpClient.GetStream();
                    // These timeouts also bound the byte-by-byte CONNECT read and the handshake,
                    // so a silent peer cannot stall the caller for longer than 5 seconds per
                    // operation.
                    networkStream.ReadTimeout = TLS_PROBE_TIMEOUT_MS;
                    networkStream.WriteTimeout = TLS_PROBE_TIMEOUT_MS;

                    if (proxyUri != null)
                    {
                        // The tunnel targets the original host and port, not the proxy's, so the
                        // TLS handshake below reaches the download server.
                        if (!TryEstablishProxyTunnel(networkStream, uri.Host, port, logger))
                        {
                            return;
                        }
                    }

                    using (var sslStream = new SslStream(networkStream, false))
                    {
                        try
                        {
                            // Passing false skips the revocation check, so the probe does not add
                            // a revocation lookup that the logged result does not need.
                            sslStream.AuthenticateAsClient(uri.Host, null, Tls13SslProtocol | SslProtocols.Tls12, false);
                        }
                        catch (NotSupportedException)
                        {
                            // The runtime/OS does not accept the TLS 1.3 flag here; fall back to TLS 1.2 only
                            sslStream.AuthenticateAsClient(uri.Host, null, SslProtocols.Tls12, false);
                        }

                        var negotiated = sslStream.SslProtocol;
                        // This value is recorded only when a handshake completes.
                        // DescribeDownloadFailure reads it later and shows nothing for hosts whose
                        // probe failed.
                        _negotiatedTlsByHost[hostKey] = negotiated.ToString();

                        if ((negotiated & Tls13SslProtocol) == Tls13SslProtocol)
                        {
                            logger?.LogDebug($"TLS 1.3 negotiation to [{hostKey}] succeeded (negotiated protocol: {negotiated}).");
                        }
                        else
                        {
                            logger?.LogDebug($"TLS 1.3 was not negotiated to [{hostKey}]; fell back to {negotiated}.");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // All probe failures, including certificate errors from the handshake, are logged
                // at debug level and swallowed, so preparing a download never fails because of the
                // probe.
                logger?.LogDebug($"Unable to confirm the negotiated TLS version for [{hostKey}]: {ex.Message}");
            }
        }

        /// <summary>
        /// Replaces the generic "The request was aborted" (a WinHTTP abort on .NET Framework) with an actionable diagnostic
        /// that names the effective proxy, the configured TLS protocol set, the last negotiated TLS version for the host, and
        /// every exception underneath - including the native Win32Exception cause that the inner HttpRequestException hides.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="uri"></param>
        /// <param name="proxy"></param>
        internal static string DescribeDownloadFailure(Exception ex, Uri uri, IWebProxy proxy)
        {
            var sb = new StringBuilder();

            string proxyDescription = "none (direct)";
            try
            {
                // This resolves the proxy the same way as the TLS probe, so the reported proxy
                // matches the path the probe measured.
                if (proxy != null && uri != null && !proxy.IsBypassed(uri))
                {
                    var proxyUri = proxy.GetProxy(uri);
                    if (proxyUri != null && !proxyUri.Equals(uri))
                    {
                        proxyDescription = proxyUri.ToString();
                    }
                }
            }
            catch
            {
                // Proxy resolution is best-effort diagnostics only
            }

            sb.Append($"Effective proxy: {proxyDescription}. ");
            sb.Append($"Configured TLS: {ServicePointManager.SecurityProtocol}. ");

            if (uri != null)
            {
                int port = uri.Port > 0 ? uri.Port : 443;
                if (_negotiatedTlsByHost.TryGetValue($"{uri.Host}:{port}", out var negotiated))
                {
                    sb.Append($"Last TLS negotiated to host: {negotiated}. ");
                }
            }

            var chain = new List<string>();
            var current = ex;
            // The whole InnerException chain is walked outermost first, for example "WebException
            // status ... -> HttpRequestException: ... -> Win32/WinHTTP error 12030 (0x00002EEE):
            // ...".
            while (current != null)
            {
                switch (current)
                {
                    // Cases are matched in order. SocketException derives from Win32Exception, so
                    // it has to come before the Win32 case or it would never be reached.
                    case SocketException sockEx:
                        chain.Add($"SocketException {sockEx.SocketErrorCode} (native {sockEx.ErrorCode})");
                        break;
                    case AuthenticationException authEx:
                        chain.Add($"TLS/authentication failure: {authEx.Message}");
                        break;
                    case System.ComponentModel.Win32Exception win32Ex:
                        // The unchecked cast shows negative HRESULT-style codes as 8 hex digits
                        // instead of a minus sign.
                        chain.Add($"Win32/WinHTTP error {win32Ex.NativeErrorCode} (0x{unchecked((uint)win32Ex.NativeErrorCode):X8}): {win32Ex.Message}");
                        break;
                    case WebException webEx:
                        chain.Add($"WebException status {webEx.Status}: {webEx.Message}");
                        break;
                    default:
                        chain.Add($"{current.GetType().Name}: {current.Message}");
                        break;
                }
                current = current.InnerException;
            }

            sb.Append("Exception chain: ").Append(string.Join(" -> ", chain)).Append('.');
            return sb.ToString();
        }

        /// <summary>
        /// Issues a CONNECT request through the proxy and reads the response head, so the TLS probe measures the path
        /// the real transfer takes. Returns false when the proxy refuses the tunnel - in that case the transfer itself will
        /// fail, and the probe reports that instead of a misleading TLS result.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="targetHost"></param>
        /// <param name="targetPort"></param>
        /// <param name="logger"></param>
        private static bool TryEstablishProxyTunnel(System.Net.Sockets.NetworkStream stream, string targetHost, int targetPort, VelverenLogger logger)
        {
            try
            {
                string connect = $"CONNECT {targetHost}:{targetPort} HTTP/1.1\r\nHost: {targetHost}:{targetPort}\r\n\r\n";
                byte[] connectBytes = System.Text.Encoding.ASCII.GetBytes(connect);
                stream.Write(connectBytes, 0, connectBytes.Length);

                // Read the response head byte by byte until the blank line that terminates it
                var responseHead = new System.Text.StringBuilder();
                byte[] buffer = new byte[1];
                // Reading stops at the blank line, at end of stream, or after 4096 characters, so
                // a misbehaving proxy cannot make this loop run without end.
                while (!responseHead.ToString().EndsWith("\r\n\r\n", StringComparison.Ordinal) && responseHead.Length < 4096)
                {
                    if (stream.Read(buffer, 0, 1) == 0)
                    {
                        break;
                    }
                    responseHead.Append((char)buffer[0]);
                }

                string response = responseHead.ToString();
                // This matches any " 200 " in the head, with no parse of the status line, so
                // "HTTP/1.1 200 Connection established" is accepted.
                if (response.IndexOf(" 200 ", StringComparison.Ordinal) >= 0)
                {
                    return true;
                }

                logger?.LogDebug($"TLS probe could not establish a proxy tunnel to [{targetHost}:{targetPort}] (proxy did not accept the CONNECT); skipping TLS version confirmation.");
                return false;
            }
            catch (Exception ex)
            {
                logger?.LogDebug($"TLS probe failed to tunnel through the proxy to [{targetHost}:{targetPort}]: {ex.Message}");
                return false;
            }
        }

        public static bool HostnameIsLocalMachine(string hostname)
        {
            if (string.IsNullOrEmpty(hostname))
                return false;

            return hostname.Equals("localhost", StringComparison.OrdinalIgnoreCase) ||
                   hostname.Equals("127.0.0.1", StringComparison.OrdinalIgnoreCase) ||
                   hostname.Equals("::1", StringComparison.OrdinalIgnoreCase) ||
                   hostname.Equals(".", StringComparison.OrdinalIgnoreCase) ||
                   hostname.Split('.')[0].Equals(Environment.MachineName.Split('.')[0], StringComparison.OrdinalIgnoreCase);
        }

        public static string[] ResolveAliases(string hostname)
        {
            if (string.IsNullOrEmpty(hostname))
                return Array.Empty<string>();

            // Dns.GetHostEntry throws on a failed lookup. Unlike ResolveHostname, this method lets
            // that exception reach the caller.
            var entry = Dns.GetHostEntry(hostname);
            return entry.Aliases;
        }

        /// <summary>
        /// Resolves hostname to its fully qualified domain name (FQDN)
        /// </summary>
        /// <param name="hostname">The hostname to resolve</param>
        /// <returns>FQDN of the hostname, or original hostname if resolution fails</returns>
        public static string ResolveHostname(string hostname, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(hostname))
                return hostname;
            try
            {
                // Local names are swapped for the machine name first, so "localhost" resolves to
                // the machine's FQDN rather than to "localhost".
                hostname = ResolveLocalhostToMachineName(hostname);
                IPHostEntry hostEntry = Dns.GetHostEntry(hostname);

                return hostEntry.HostName;
            }
            catch (SocketException ex)
            {
                logger?.LogDebug($"DNS resolution failed for hostname '{hostname}': {ex.Message}");
                return hostname;
            }
            catch (Exception ex)
            {
                logger?.LogDebug($"Unexpected error resolving hostname '{hostname}': {ex.Message}");
                return hostname;
            }
        }

        /// <summary>
        /// Converts localhost or 127.0.0.1 to actual machine name
        /// </summary>
        /// <param name="hostname">The hostname to convert</param>
        /// <returns>Machine name if input is localhost, otherwise returns original hostname</returns>
        public static string ResolveLocalhostToMachineName(string hostname)
        {
            if (string.IsNullOrEmpty(hostname))
                return hostname;

            if (HostnameIsLocalMachine(hostname))
                return Environment.MachineName;

            return hostname;
        }

        internal static int GetDownloadTimeoutValue()
        {
            return _cachedDownloadTimeout.Value;
        }

        internal static int GetUploadTimeoutValue()
        {
            return _cachedUploadTimeout.Value;
        }

        internal static int GetMetadataTimeoutValue()
        {
            return _cachedMetadataTimeout.Value;
        }

        private static int GetTimeoutValueFromRegistry(string valueName, int defaultMilliseconds = DEFAULT_TIMEOUT_VALUE, int defaultSeconds = DEFAULT_TIMEOUT_VALUE_IN_SECONDS)
        {
            int timeoutValue = defaultMilliseconds;

            try
            {
                // Disposing the Registry.LocalMachine root handle is allowed. Each call gets a
                // usable root again.
                using (RegistryKey baseKey = Registry.LocalMachine)
                using (RegistryKey subKey = baseKey.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service"))
                {
                    if (subKey != null)
                    {
                        // The registry value is in seconds. For example, 300 becomes 300000 ms.
                        // The cast throws for any value that is not a REG_DWORD, and that leaves
                        // the default in place.
                        timeoutValue = (int)subKey.GetValue(valueName, defaultSeconds) * 1000;
                    }
                }
            }
            catch (Exception)
            {
                // Return default value if registry access fails, as cached value is used this won't happen 100 times
            }

            // Validate and clamp timeout value
            timeoutValue = Math.Min(MAX_TIMEOUT_VALUE, Math.Max(MIN_TIMEOUT_VALUE, timeoutValue));
            return timeoutValue;
        }

        /// <summary>
        /// Formats the supplied file size in bytes into a more readable format e.g. KB, MB etc.
        /// </summary>
        /// <param name="fileSize">The filesize in bytes (combined.length)</param>
        /// <param name="logger"></param>
        public static string GetFormattedFileSize(long fileSize, VelverenLogger logger = null)
        {
            try
            {
                string fileSizeMeasurement = " B";

                if (fileSize >= 1024)
                {
                    // Integer division drops the fraction before formatting, so 1536 bytes shows
                    // as "1.00 KB", not "1.50 KB". MB is the largest unit used.
                    fileSize = fileSize / 1024; //1024 bytes = 1 KB
                    fileSizeMeasurement = " KB";

                    if (fileSize >= 1024) //1024 kb = 1 MB
                    {
                        fileSize = fileSize / 1024;
                        fileSizeMeasurement = " MB";
                    }
                }

                return string.Format("{0:0.00}{1}", fileSize, fileSizeMeasurement);
            }
            catch (Exception ex)
            {
                logger?.LogError(ex.Message);
            }
            return string.Empty;
        }

        /// <summary>
        /// Extracts the host portion from a proxy URL. If the URL is invalid,
        /// returns the original input so callers can still pass it to WebProxy.
        /// </summary>
        /// <param name="proxyUrl">Configured proxy URL, IP address, or host name.</param>
        /// <returns>The host portion of the URL, or a trimmed copy of the original value when it cannot be parsed as an absolute URI.</returns>
        public static string NormalizeProxyHost(string proxyUrl)
        {
            if (string.IsNullOrWhiteSpace(proxyUrl))
                return string.Empty;

            string trimmed = proxyUrl.Trim();

            if (Uri.TryCreate(trimmed, UriKind.Absolute, out Uri uri) && !string.IsNullOrEmpty(uri.Host))
            {
                return uri.Host;
            }

            return trimmed;
        }

        /// <summary>
        /// Indicates that the supplied proxy credentials can not be recovered
        /// in this process, so connecting directly would do nothing but fail
        /// with a misleading proxy authentication error.
        /// </summary>
        internal static bool IsMaskedSecret(string secret)
        {
            // The password is compared ordinally to a fixed mask string. Only an exact match
            // counts as masked.
            return string.Equals(secret, "••••••••••••••••••••••••••••••••", StringComparison.Ordinal);
        }

        /// <summary>
        /// Gets the configured proxy server address along with credentials
        /// </summary>
        /// <param name="proxyConfiguration"></param>
        /// <returns></returns>
        public static IWebProxy GetProxy(ProxyConfiguration proxyConfiguration, VelverenLogger logger = null)
        {
            try
            {
                logger?.LogDebug("Getting proxy information from settings");

                if (proxyConfiguration.ProxyMethod == Enums.ProxyMethods.NoProxy)
                {
                    logger?.LogDebug("No proxy will be used");
                    return null;
                }

                string proxyHost = NormalizeProxyHost(proxyConfiguration.ProxyUrl);

                // The WebProxy(host, port) constructor throws on a host it cannot form an address
                // from, and the catch below then falls back to no proxy.
                var proxy = new WebProxy(proxyHost, proxyConfiguration.ProxyPort);

                if (proxyConfiguration.ProxyMethod == Enums.ProxyMethods.ExpliciteProxyWithAuth)
                {
                    if (IsMaskedSecret(proxyConfiguration.ProxyPassword))
                    {
                        // No credentials are sent when the password is masked.
                        logger?.LogWarning(
                            "The proxy password is not available to this process, so the configured proxy account " +
                            "cannot be used here and no credentials will be sent. Requests made by this process " +
                            "will be refused by the proxy; features that fetch content directly, such as product " +
                            "icons in the console, fall back to a placeholder. Publishing is unaffected because " +
                            "the service holds the real credentials.");

                        proxy.UseDefaultCredentials = false;
                        proxy.Credentials = null;
                    }
                    else
                    {
                        logger?.LogDebug("Proxy with Auth will be used");

                        proxy.UseDefaultCredentials = false;
                        proxy.Credentials = new NetworkCredential(proxyConfiguration.ProxyLogin, proxyConfiguration.ProxyPassword);
                    }
                }
                else
                {
                    logger?.LogDebug("Proxy without Auth will be used");
                    // Without auth, the process's own Windows credentials are still offered if the
                    // proxy challenges.
                    proxy.UseDefaultCredentials = true;
                }

                return proxy;
            }
            catch (Exception ex)
            {
                // This throws NullReferenceException if proxyConfiguration itself is null, since
                // the catch dereferences it too.
                logger?.LogException($"while getting proxy from: [{proxyConfiguration.ProxyUrl}]:[{proxyConfiguration.ProxyPort}]", ex);
            }

            logger?.LogError("The configured proxy could not be used, so requests will be attempted without a proxy. Verify the Proxy URL and port on the Advanced tab. On a network that only permits outbound traffic through the proxy, every download will fail until this is corrected.");
            return null;
        }

        /// <summary>
        /// Gets the configured proxy server address along with credentials
        /// </summary>
        /// <param name="proxyMethod"></param>
        /// <param name="proxyUrl"></param>
        /// <param name="proxyPort"></param>
        /// <param name="proxyLogin"></param>
        /// <param name="proxyPassword"></param>
        /// <returns></returns>
        public static IWebProxy GetProxy(Enums.ProxyMethods proxyMethod, string proxyUrl, int proxyPort, string proxyLogin, string proxyPassword, VelverenLogger logger = null)
        {
            var proxyConfiguration = new ProxyConfiguration()
            {
                ProxyMethod = proxyMethod,
                ProxyUrl = proxyUrl,
                ProxyPort = proxyPort,
                ProxyLogin = proxyLogin,
                ProxyPassword = proxyPassword
            };

            return GetProxy(proxyConfiguration, logger);
        }

        public static HttpClient GetProxyfiedHttpClient(IWebProxy webProxy)
        {
            var httpClientHandler = new HttpClientHandler
            {
                Proxy = webProxy
            };

            return new HttpClient(httpClientHandler);
        }

        internal static string GetUserAgent()
        {
            // No separator is added, so the version is appended straight onto the agent name.
            return $"{HTTP_AGENT_NAME}{Assembly.GetExecutingAssembly().GetName().Version}";
        }

        /// <summary>
        /// Pings the time stamp server to ensure it can be reached
        /// </summary>
        public static string IsTimestampServerReachable(Uri uri)
        {

            bool tcpTest = TestTcpConnection(uri);
            bool httpTest = TestHttpConnectionToTimestampServer(uri);

            // The TCP test never uses a proxy. The HTTP test uses the system default proxy, so the
            // two results can differ on a proxied network.
            return (tcpTest ? "TCP port (w/o proxy) opened." : "TCP port (w/o proxy) closed.") +
                   " " +
                   (httpTest ? "HTTP connection (w/o explicit proxy) opened." : "HTTP connection (w/o explicit proxy) closed.");
        }

        /// <summary>
        /// Pings the web server to ensure it can be reached
        /// </summary>
        public static string IsWebServerReachable(Uri address, IWebProxy proxy)
        {

            bool tcpTest = TestTcpConnection(address);
            bool httpTest = TestHttpConnectionToWebServer(address, proxy);

            string proxyMode = proxy == null ? "w/o explicit proxy" : "with explicit proxy";

            return (tcpTest ? "TCP port (w/o proxy) opened." : "TCP port (w/o proxy) closed.") +
                   " " +
                   (httpTest ? $"HTTP connection ({proxyMode}) opened." : $"HTTP connection ({proxyMode}) closed.");
        }

        /// <summary>
        /// Returns the latest time posted against https://www.google.com/ - Uses the passed in proxy OR no proxy to test with
        /// </summary>
        public static async Task<string> GetInternetTime(IWebProxy proxy = null)
        {
            var webRequest = WebRequest.Create(INTERNET_TIME_URL) as HttpWebRequest;
            webRequest.Proxy = proxy;

            // The date header comes from the response. A non-success status throws WebException
            // from GetResponseAsync instead of returning.
            using (WebResponse response = await webRequest.GetResponseAsync())
                return response.Headers["date"];
        }

        private static bool TestTcpConnection(Uri uri)
        {
            using (TcpClient tcpClient = new TcpClient())
            {
                try
                {
                    // This connect has no timeout of its own, so an unreachable host blocks for
                    // the operating system's connect timeout.
                    tcpClient.Connect(uri.Host, uri.Port);
                    return tcpClient.Connected;
                }
                catch
                { }
            }

            return false;
        }

        public static bool TestHttpConnectionToTimestampServer(Uri uri)
        {
            //DER encoded bytes for timestamp requests with SHA-1 option
            byte[] sampleRequestBytes = { 0x30, 0x29, 0x02, 0x01, 0x01, 0x30, 0x21, 0x30, 0x09, 0x06, 0x05, 0x2b, 0x0e, 0x03, 0x02, 0x1a, 0x05, 0x00, 0x04, 0x14, 0xcf, 0xe9, 0xc7, 0xf9, 0x75, 0x9e, 0x79, 0xe3, 0x15, 0x5e, 0x84, 0x5c, 0x9b, 0x71, 0x72, 0x46, 0xff, 0xd2, 0xd0, 0x46, 0x01, 0x01, 0xff };

            try
            {
                HttpWebRequest httpWebRequest = WebRequest.Create(uri) as HttpWebRequest;
                httpWebRequest.Method = "POST";
                httpWebRequest.ContentType = "application/timestamp-query";

                using (Stream requestDataStream = httpWebRequest.GetRequestStream())
                {
                    requestDataStream.Write(sampleRequestBytes, 0, sampleRequestBytes.Length);
                    requestDataStream.Close();

                    using (WebResponse webResponse = httpWebRequest.GetResponse())
                    using (Stream responseStream = webResponse.GetResponseStream())
                    using (MemoryStream readResponseStream = new MemoryStream())
                    {
                        byte[] buffer = new byte[16 * 1024];
                        { 
                            int read;
                            while (((read = responseStream.Read(buffer, 0, buffer.Length)) > 0))
                            {
                                readResponseStream.Write(buffer, 0, read);
                            }
                        }
                        responseStream.Close();
                    }
                }

                // Any response body read in full counts as reachable. The content is never
                // checked.
                return true;
            }
            catch
            { }

            return false;
        }

        private static bool TestHttpConnectionToWebServer(Uri address, IWebProxy proxy)
        {
            try
            {
                using (var handler = new HttpClientHandler())
                {
                    handler.Proxy = proxy;
                    using (var client = new HttpClient(handler))
                    {
                        // The protocol is set before the request so this test negotiates TLS the
                        // same way downloads do.
                        ConfigureSecurityProtocol();
                        // A non-2xx status gives false, and so does any exception.
                        return client.GetAsync(address).GetAwaiter().GetResult().IsSuccessStatusCode;
                    }
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Converts the timeout value (in milliseconds) into a more readable format
        /// </summary>
        /// <param name="timeoutMS">the value in milliseconds to convert</param>
        /// <returns>The converted value i.e. 15 minutes and 5 seconds</returns>
        internal static string ConvertTimeout(Int32 timeoutMS)
        {
            var timeout = TimeSpan.FromMilliseconds(timeoutMS);

            int hours = timeout.Hours;         // Gets the hours component
            int minutes = timeout.Minutes;     // Gets the minutes component
            int seconds = timeout.Seconds;     // Gets the seconds component

            // Hours are folded into minutes, so 3605000 ms gives "60 minutes and 5 seconds". Days
            // are ignored, but clamped timeouts never reach a day.
            if (hours > 0)
                return $"{((hours * 60) + minutes)} minutes and {seconds} seconds";

            return $"{(minutes > 0 ? $"{minutes} minutes and " : String.Empty)}{seconds} seconds";
        }

        /// <summary>
        /// Gets a sanitized string representation of HTTP headers, excluding sensitive information like Authorization and API keys
        /// </summary>
        /// <param name="headers">The HTTP headers to process</param>
        /// <returns>A string representation of the headers excluding sensitive information</returns>
        internal static string GetSanitizedHeaderString(params HttpHeaders[] headers)
        {
            StringBuilder sanitizedHeaders = new StringBuilder();
            sanitizedHeaders.Append("{\r\n");

            for (int i = 0; i < headers.Length; i++)
            {
                var header = headers[i];
                if (header == null) continue;

                foreach (var kvp in header)
                {
                    foreach (string value in kvp.Value)
                    {
                        // Skip sensitive headers like Authorization and API keys
                        if (!kvp.Key.Equals("Authorization", StringComparison.OrdinalIgnoreCase) &&
                            !kvp.Key.Equals("x-api-key", StringComparison.OrdinalIgnoreCase))
                        {
                            sanitizedHeaders.Append("  ");
                            sanitizedHeaders.Append(kvp.Key);
                            sanitizedHeaders.Append(": ");
                            sanitizedHeaders.Append(value);
                            sanitizedHeaders.Append("\r\n");
                        }
                    }
                }
            }

            sanitizedHeaders.Append('}');
            return sanitizedHeaders.ToString();
        }

        /// <summary>
        /// Sanitizes a URL by removing sensitive query string parameters.
        /// Returns the URL unchanged if it is null, empty, or contains no query string.
        /// </summary>
        internal static string GetSanitizedUrl(string url)
        {
            if (string.IsNullOrEmpty(url))
                return url;

            if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri))
                return url;

            // No query string - nothing to sanitize
            if (string.IsNullOrEmpty(uri.Query))
                return url;

            // Reconstruct without query string to avoid leaking SAS tokens, API keys, etc.
            string sanitized = uri.GetLeftPart(UriPartial.Path);
            return sanitized + "?<redacted>";
        }

    }
}
