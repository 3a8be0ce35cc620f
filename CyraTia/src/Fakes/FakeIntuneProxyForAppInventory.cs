/*
 * Implements IIntuneProxy over an in-memory list: tests fill Devices with FakeDevice objects, each
 * holding FakeApplication entries, and the proxy turns that list into Graph-shaped JSON strings.
 * GetFromIntuneAsync answers managedDevices and detectedApps URLs from the list and sends any
 * other URL over a real HttpClient. PostBatchToAzureAsync builds one batch response per device,
 * listing that device's apps. Devices and apps render only their own JSON members through GetJson,
 * and the proxy wraps each in braces and joins them with commas. Most other members do nothing,
 * return empty results, or throw NotImplementedException.
 */
using VellaRix;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Security.Claims;
using System.Threading.Tasks;
using System.Threading;
using CylaTra;
using TordeNia.Intune;

namespace CyraTia.Fakes
{
    public class FakeIntuneProxyForAppInventory : IIntuneProxy
    {
        private const int TEN_MEGABYTES = 10485760;

        private readonly HttpClient _httpClient = new HttpClient();

        private readonly HttpClient _anonymousHttpClient = new HttpClient();

        public string ApplicationId { get; set; } = string.Empty;

        public string ApplicationSecret { get; set; } = string.Empty;

        public string ApplicationCertificateThumbprint { get; set; } = string.Empty;

        public string ApplicationCertificateStoreName { get; set; } = string.Empty;

        public string AuthenticationUrl { get; } = string.Empty;

        /// <summary>
        /// Defaults to the moment the proxy is created; RenewAuthorizationHeader here does not
        /// change it.
        /// </summary>
        public DateTime AuthHeaderExpirationDate { get; set; } = DateTime.Now;

        public string Authority { get; } = string.Empty;

        /// <summary>
        /// The fake responses are built from this list as it stands at call time, so callers add
        /// devices before querying.
        /// </summary>
        public List<FakeDevice> Devices { get; } = new List<FakeDevice>();

        public FakeIntuneProxyForAppInventory(string authority, string authenticationUrl)
        {
            Logger.Write("Using a fake IntuneProxy: FakeIntuneProxyForAppInventory");
            Authority = authority;
            AuthenticationUrl = authenticationUrl;
        }

        public X509Certificate2 ApplicationCertificate { get; set; }

        /// <summary>
        /// Reading JsonWebToken, WebProxy or IntuneTenantId throws NotImplementedException, so code
        /// run against this fake must not read them.
        /// </summary>
        public string JsonWebToken => throw new NotImplementedException();

        public IWebProxy WebProxy => throw new NotImplementedException();

        public string IntuneTenantId => throw new NotImplementedException();

        public void DeleteFromIntune(string url)
        {
            // do nothing
        }

        public void DeleteFromIntune(string url, StringContent body)
        {
            // do nothing
        }

        public void GetAuthorizationHeader()
        {
            // do nothing
        }

        /// <summary>
        /// The synchronous read returns an empty string for every URL; only the one-argument async
        /// overload serves the device data.
        /// </summary>
        public string GetFromIntune(string url, IntuneProxy.ConsistencyLevel level)
        {
            return string.Empty;
        }

        public async Task<string> GetFromIntuneAsync(string url)
        {
            var output = string.Empty;

            // Matching is by prefix, so URLs carrying a query such as ?$select=id,deviceName still
            // reach this branch; the query is ignored and the whole list is returned.
            if (url.StartsWith("https://graph.microsoft.com/beta/deviceManagement/managedDevices"))
            {
                // A doubled brace in the format string is a literal brace, and @odata.count
                // receives the number of devices.
                output = string.Format("{{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/managedDevices(id,deviceName)\",\"@odata.count\": {0},\"value\": [",
                Devices.Count);
                if (Devices.Any())
                {
                    foreach (var device in Devices)
                    {
                        output += "{" + device.GetJson() + "},";
                    }
                    // Drops the comma after the last object; the Any check ensures one was
                    // appended, so an empty list keeps the opening bracket and yields "value": [].
                    output = output.Substring(0, output.Length - 1);
                }

                output += "]}";
                return output;
            }

            if (url.StartsWith("https://graph.microsoft.com/beta/deviceManagement/detectedApps"))
            {
                output = string.Format("{{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/detectedApps\",\"@odata.count\": {0},\"value\": [",
                Devices.Sum(da => da.DetectedApp.Count));

                // Guarded on apps rather than devices, because devices without apps append nothing
                // and trimming then would cut the opening bracket.
                if (Devices.Any(d => d.DetectedApp.Count > 0))
                {
                    foreach (var device in Devices)
                    {
                        foreach (var app in device.DetectedApp)
                        {
                            output += "{" + app.GetJson() + "},";
                        }
                    }
                    output = output.Substring(0, output.Length - 1);
                }

                output += "]}";
                return output;
            }

            // Any other URL goes to the network; RenewAuthorizationHeader is a no-op here, so this
            // class adds no authorization header.
            RenewAuthorizationHeader();

            HttpResponseMessage response;

            response = await _httpClient.GetAsync(url);

            // A non-success status is logged but not rethrown, so the response body, even an error
            // body, is still read and returned.
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                Logger.Write("GetAsync failed for URI: " + url + " [" + ex.ToString() + "]", Logger.Severity.ERROR);
            }

            var SanitizeOutput = await response.Content.ReadAsStringAsync();

            return SanitizeOutput;
        }
        
        public string PostBatchToAzure(string batch)
        {
            return string.Empty;
        }

        public async Task<string> PostBatchToAzureAsync(StringContent batch)
        {
            // The batch content is not read; each device gets one response entry, with ids
            // numbered from 1 in list order.
            var output = "{\"responses\": [";
            if (Devices.Count > 0)
            {
                var responseIndex = 0;
                if (Devices.Count > 0)
                {
                    foreach (var device in Devices)
                    {
                        responseIndex++;
                        // The entry ends later with ]}}, which closes the detectedApps array, the
                        // body object and the response object; DeviceId fills the deviceName
                        // field.
                        output += string.Format("{{\"id\": \"{0}\",\"status\": 200,\"headers\": {{\"OData-Version\": \"4.0\",\"Content-Type\": \"application/json;odata.metadata=minimal;odata.streaming=true;IEEE754Compatible=false;charset=utf-8\"}},\"body\": {{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/managedDevices(deviceName,detectedApps,detectedApps())/$entity\",\"deviceName\": \"{1}\",\"detectedApps\": [",
                        responseIndex, device.DeviceId);
                        if (device.DetectedApp.Count > 0)
                        {
                            foreach (var app in device.DetectedApp)
                            {
                                output += "{" + app.GetJson() + "},";
                            }
                            // Trims only when the device has apps, so a device without apps keeps
                            // an empty detectedApps array.
                            output = output.Substring(0, output.Length - 1);
                        }
                        output += "]}},";
                    }
                    // Removes the comma after the last device entry; with no devices the output is
                    // {"responses": []}.
                    output = output.Substring(0, output.Length - 1);
                }
            }
            output += "]}";
            return output;
        }
        public Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// PatchToIntune, both PutToAzure overloads and PostToIntuneAsync return a new
        /// HttpResponseMessage, whose default status is 200 OK, so callers see success while
        /// nothing is sent.
        /// </summary>
        public HttpResponseMessage PatchToIntune(string url, string body)
        {
            return new HttpResponseMessage();
        }

        public string Post(string url, string body)
        {
            return string.Empty;
        }

        public void RenewAuthorizationHeader()
        {
            // do nothing
        }

        public void DownloadFromAzure(string url, string path)
        {
            // do nothing
        }

        public HttpResponseMessage PutToAzure(string url, string headerKey, string headerValue, string body)
        {
            return new HttpResponseMessage();
        }

        public HttpResponseMessage PutToAzure(string url, string body)
        {
            return new HttpResponseMessage();
        }

        public IEnumerable<Claim> GetGrantedPermissions(string jsonWebToken)
        {
            throw new NotImplementedException();
        }

        public Task<HttpResponseMessage> PostToIntuneAsync(string url, string body)
        {
            return Task.FromResult(new HttpResponseMessage());
        }

        public Task DownloadFile(string url, string path, CancellationToken ct)
        {
            throw new NotImplementedException();
        }

        public Task<string> GetFromIntuneAsync(string url, IntuneProxy.ConsistencyLevel level)
        {
            throw new NotImplementedException();
        }

        public Task RenewAuthorizationHeaderAsync()
        {
            throw new NotImplementedException();
        }

        public Task GetAuthorizationHeaderAsync()
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Holds a name, a GUID id and a list of detected apps; the constructors differ in whether the
    /// name is given or generated and whether apps are added at once.
    /// </summary>
    public class FakeDevice
    {
        public FakeDevice()
        {
            // Generated names take the first 8 characters of a new GUID, e.g. FakeDevice-3f2a9c1b.
            DeviceName = "FakeDevice-" + Guid.NewGuid().ToString().Substring(0,8);
        }

        public FakeDevice(string deviceName)
        {
            DeviceName = deviceName;
        }

        public FakeDevice(int appCount, bool wellknownApp)
        {
            DeviceName = "FakeDevice-" + Guid.NewGuid().ToString().Substring(0, 8);
            AddFakeApps(appCount, wellknownApp);
        }

        public FakeDevice(string deviceName, int appCount, bool wellknownApp)
        {
            DeviceName = deviceName;
            AddFakeApps(appCount, wellknownApp);
        }

        public string DeviceName { get; private set; } = string.Empty;

        /// <summary>
        /// A fresh GUID per instance, assigned by the initializer before any constructor body runs.
        /// </summary>
        public string DeviceId { get; private set; } = Guid.NewGuid().ToString();

        public List<FakeApplication> DetectedApp { get; } = new List<FakeApplication>();

        public void AddFakeApp(string name)
        {
            DetectedApp.Add(new FakeApplication(name));
        }

        public void AddFakeApps(List<FakeApplication> apps)
        {
            foreach (FakeApplication app in apps)
            {
                DetectedApp.Add(app);
            }
        }

        public void AddFakeApps(int count, bool wellknownApp)
        {
            // Masking with 0x7fffffff keeps the low 31 bits of the tick count, so the cast to int
            // never gives a negative seed.
            Random myRandom = new Random((int)(DateTime.Now.Ticks & 0x7fffffff));
            var upperBounds = WellknownApp.wellknownAppNames.GetUpperBound(0);

            for (var i = 0; i < count; i++)
            {
                FakeApplication app;
                if (wellknownApp)
                {
                    // Up to 20 draws look for a name not yet in DetectedApp; Contains uses
                    // FakeApplication.Equals, which compares display names ignoring case. If every
                    // draw collides, the last one is added anyway, so exactly count apps are
                    // always added.
                    var tryWellknown = 0;

                    do
                    {
                        app = new FakeApplication(WellknownApp.wellknownAppNames[myRandom.Next(0, upperBounds)]);
                        tryWellknown++;
                        if (!DetectedApp.Contains(app))
                            break;
                    }
                    while (tryWellknown < 20);
                }
                else
                {
                    app = new FakeApplication();
                }

                DetectedApp.Add(app);
            }
        }

        public void AddWellKnownFakeApp(int index)
        {
            // index must lie within WellknownApp.wellknownAppNames or the array access throws;
            // unlike AddFakeApps, no duplicate check is made.
            FakeApplication app = new FakeApplication(WellknownApp.wellknownAppNames[index]);
            DetectedApp.Add(app);
        }

        /// <summary>
        /// Returns only the members, without braces, so the proxy can wrap each device and join
        /// them with commas.
        /// </summary>
        public string GetJson()
        {
            return  "\"id\": \"" + DeviceId + "\",\"deviceName\": \"" + DeviceName + "\"";
        }

        public override string ToString()
        {
            return DeviceName;
        }
    }

    /// <summary>
    /// DeviceCount and SizeInByte have private setters that no constructor assigns, so both stay 0.
    /// </summary>
    public class FakeApplication : IEquatable<FakeApplication>
    {
        public FakeApplication()
        {
            Random myRandom = new Random((int)(DateTime.Now.Ticks & 0x7fffffff));
            // The AppId initializer has already run, so the name embeds this instance's GUID.
            DisplayName = "FakeApp-" + AppId;
            // Each part comes from a half-open range: 1–17, 1–119, 50–999 and 100–699, e.g.
            // 3.42.517.260.
            Version = string.Format("{0}.{1}.{2}.{3}", myRandom.Next(1, 18), myRandom.Next(1, 120), myRandom.Next(50, 1000), myRandom.Next(100, 700));
        }

        public FakeApplication(string appName)
        {
            Random myRandom = new Random((int)(DateTime.Now.Ticks & 0x7fffffff));
            DisplayName = appName;
            Version = string.Format("{0}.{1}.{2}.{3}", myRandom.Next(1, 18), myRandom.Next(1, 120), myRandom.Next(50, 1000), myRandom.Next(100, 700));
        }

        public FakeApplication(string appName, string appVersion, string appId)
        {
            DisplayName = appName;
            Version = appVersion;
            AppId = appId;
        }

        public long SizeInByte { get; private set; }

        public string AppId { get; private set; } = Guid.NewGuid().ToString();

        public string DisplayName { get; private set; } = string.Empty;

        public string Version { get; private set; } = string.Empty;

        public int DeviceCount { get; private set; }

        /// <summary>
        /// Only DisplayName counts, ignoring case, so apps with equal names but different versions
        /// or ids are equal.
        /// </summary>
        public bool Equals(FakeApplication other)
        {
            if (other == null)
                return false;

            return (string.Compare(this.DisplayName, other.DisplayName, true) == 0);
        }

        public string GetJson()
        {
            // deviceCount is written as 1 for every app; like FakeDevice.GetJson, the braces are
            // left to the caller.
            return string.Format("\"id\": \"{0}\",\"displayName\": \"{1}\",\"version\": \"{2}\",\"sizeInByte\": {3},\"deviceCount\": 1",
            AppId, DisplayName,
            Version, SizeInByte);
        }

        public override string ToString()
        {
            return DisplayName + " " + Version;
        }
    }
}
