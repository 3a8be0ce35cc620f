/*
 * Stands in for the Intune Graph proxy in app-inventory tests. GetFromIntuneAsync and
 * PostBatchToAzureAsync build Graph-shaped JSON from the in-memory Devices list at call time,
 * while the other members return empty results or throw NotImplementedException. FakeDevice holds
 * an id, a name and a list of FakeApplication entries, which are either random or drawn from the
 * WellknownApp name pool. FakeApplication compares by display name without regard to case, and
 * AddFakeApps relies on this to avoid duplicate well-known names. All JSON is put together by
 * string concatenation from each object's GetJson fragment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Intune;
using AlroRex.Intune.Interfaces;

namespace AlroRex.Intune
{
    public class FakeIntuneProxyForAppInventory : IIntuneProxy
    {
        private const int TEN_MEGABYTES = 10485760;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Used only by GetFromIntuneAsync for URLs it does not fake; no headers are set on it
        /// here.
        /// </summary>
        private readonly HttpClient _httpClient = new HttpClient();
        private readonly HttpClient _anonymousHttpClient = new HttpClient();

        public string ApplicationId { get; set; } = String.Empty;
        public string ApplicationSecret { get; set; } = String.Empty;
        public string ApplicationCertificateThumbprint { get; set; } = String.Empty;
        public string ApplicationCertificateStoreName { get; set; } = String.Empty;
        public string AuthenticationUrl { get;  } = String.Empty;
        /// <summary>
        /// Defaults to the moment the instance is created.
        /// </summary>
        public DateTime AuthHeaderExpirationDate { get; set; } = DateTime.Now;
        public X509Certificate2 ApplicationCertificate { get; set; }
        public string Authority { get;  } = String.Empty;
        /// <summary>
        /// Reading this or the next two properties throws NotImplementedException.
        /// </summary>
        public string JsonWebToken => throw new NotImplementedException();

        public IWebProxy WebProxy => throw new NotImplementedException();

        public string IntuneTenantId => throw new NotImplementedException();

        /// <summary>
        /// The fake's only data source. Responses are rebuilt from this list on every call, so
        /// devices added later appear in the next response.
        /// </summary>
        public List<FakeDevice> Devices { get; } = new List<FakeDevice>();

        /// <summary>
        /// Authority and AuthenticationUrl are only stored for reading back. The logger may be
        /// null, and every log call checks for that.
        /// </summary>
        public FakeIntuneProxyForAppInventory(string authority, string authenticationUrl, VelverenLogger logger = null)
        {
            _logger = logger;
            _logger?.LogWarning("Using a fake IntuneProxy: FakeIntuneProxyForAppInventory");
            Authority = authority;
            AuthenticationUrl = authenticationUrl;
        }

        /// <summary>
        /// No-op: nothing is deleted and the task is already complete.
        /// </summary>
        public Task DeleteFromIntuneAsync(string url)
        {
            return Task.CompletedTask;
        }

        public async Task<string> GetFromIntuneAsync(string url, IntuneProxy.ConsistencyLevel consistencyLevel = IntuneProxy.ConsistencyLevel.Default, bool lightweightRetry = false)
        {
            if (url.StartsWith("https://graph.microsoft.com/beta/deviceManagement/managedDevices"))
            {
                // Doubled braces in the interpolated string produce literal braces. For example,
                // two devices give a count of 2 and a value array holding two objects, each with
                // an id and a deviceName.
                var responseBody = $"{{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/managedDevices(id,deviceName)\",\"@odata.count\": {Devices.Count},\"value\": [";
                // With no devices the loop is skipped, so there is no trailing comma to strip and
                // value stays empty.
                if (Devices.Any())
                {
                    foreach (var d in Devices)
                    {
                        responseBody += "{" + d.GetJson() + "},";
                    }

                    responseBody = responseBody.Substring(0, responseBody.Length - 1); // remove last comma
                }

                responseBody += "]}";
                return responseBody;
            }

            if (url.StartsWith("https://graph.microsoft.com/beta/deviceManagement/detectedApps"))
            {
                // Count and value flatten the apps of every device, so an app present on two
                // devices appears twice, and each entry claims a deviceCount of 1.
                var responseBody = $"{{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/detectedApps\",\"@odata.count\": {Devices.Sum(da => da.DetectedApp.Count)},\"value\": [";
                if (Devices.Any(dev => dev.DetectedApp.Count > 0))
                {
                    foreach (var d in Devices)
                    {
                        foreach (var a in d.DetectedApp)
                        {
                            responseBody += "{" + a.GetJson() + "},";
                        }
                    }

                    // Only runs when at least one app entry was written, so this always strips
                    // a comma.
                    responseBody = responseBody.Substring(0, responseBody.Length - 1); // remove last comma
                }

                responseBody += "]}";
                return responseBody;
            }

            // Ensure a 200 reply back
            var response = await _httpClient.GetAsync(url);
            try
            {
                // A failed status is only logged. The body of the error reply is still returned as
                // if it were data. An exception from GetAsync itself is thrown before this try and
                // propagates.
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                _logger?.LogError($"GetAsync failed for URI: {url} [{ex}]");
            }

            return await response.Content.ReadAsStringAsync();
        }

        /// <summary>
        /// Returns an empty string and sends nothing.
        /// </summary>
        public string PostBatchToAzure(string batch)
        {
            return string.Empty;
        }

        /// <summary>
        /// Ignores the batch content and answers with one response per device, numbered from 1 in
        /// list order, each carrying that device's detected apps. Example: device A with two apps
        /// and device B with none give ids "1" and "2", where A's detectedApps holds two objects
        /// and B's is an empty array. With no devices the reply is {"responses": []}.
        /// </summary>
        public async Task<string> PostBatchToAzureAsync(StringContent batch)
        {
            var responseBody = "{\"responses\": [";
            if (Devices.Count > 0)
            {
                var i = 0;
                if (Devices.Count > 0)
                {
                    foreach (var d in Devices)
                    {
                        i++;
                        // The deviceName field in each body is filled from DeviceId, the device's
                        // GUID string.
                        responseBody += $"{{\"id\": \"{i}\",\"status\": 200,\"headers\": {{\"OData-Version\": \"4.0\",\"Content-Type\": \"application/json;odata.metadata=minimal;odata.streaming=true;IEEE754Compatible=false;charset=utf-8\"}},\"body\": {{\"@odata.context\": \"https://graph.microsoft.com/beta/$metadata#deviceManagement/managedDevices(deviceName,detectedApps,detectedApps())/$entity\",\"deviceName\": \"{d.DeviceId}\",\"detectedApps\": [";
                        if (d.DetectedApp.Count > 0)
                        {
                            foreach (var a in d.DetectedApp)
                            {
                                responseBody += "{" + a.GetJson() + "},";
                            }

                            responseBody = responseBody.Substring(0, responseBody.Length - 1); // remove last comma
                        }

                        // Closes detectedApps, the body and the response object, then adds a comma
                        // that the step below strips from the last response.
                        responseBody += "]}},";
                    }

                    responseBody = responseBody.Substring(0, responseBody.Length - 1); // remove last comma
                }
            }

            responseBody += "]}";
            return responseBody;
        }

        /// <summary>
        /// Throws, unlike the synchronous PatchToIntune, which returns a response.
        /// </summary>
        public Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// A default HttpResponseMessage has status 200 OK, so callers see success.
        /// </summary>
        public HttpResponseMessage PatchToIntune(string url, string body)
        {
            return new HttpResponseMessage();
        }

        /// <summary>
        /// Returns an empty string and sends nothing.
        /// </summary>
        public string PostToIntune(string url, string body)
        {
            return string.Empty;
        }

        /// <summary>
        /// No-op: no file is written at path.
        /// </summary>
        public void DownloadFromAzure(string url, string path)
        {  
        }

        /// <summary>
        /// Returns a default 200 OK response without sending the body.
        /// </summary>
        public HttpResponseMessage PutToAzure(string url, string body)
        {
            return new HttpResponseMessage();
        }

        /// <summary>
        /// Throws NotImplementedException, so a test that reaches a permission lookup fails at this
        /// point.
        /// </summary>
        public IEnumerable<string> GetGrantedPermissions()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns a completed task holding a default 200 OK response.
        /// </summary>
        public Task<HttpResponseMessage> PostToIntuneAsync(string url, string body)
        {
            return Task.FromResult(new HttpResponseMessage());
        }

        /// <summary>
        /// Throws, unlike DownloadFromAzure, which does nothing.
        /// </summary>
        public Task DownloadFile(string url, string path, CancellationToken ct)
        {
            throw new NotImplementedException();
        }

        public Task<IEnumerable<string>> GetGrantedPermissionsAsync()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws, while the synchronous PutToAzure returns a 200 response.
        /// </summary>
        public Task<HttpResponseMessage> PutToAzureAsync(string url, string body)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// A device for the fake proxy, with a fixed random id, a name, and a mutable list of detected
    /// apps that the proxy serialises.
    /// </summary>
    public class FakeDevice
    {
        public string DeviceName { get; private set; } = String.Empty;
        /// <summary>
        /// A new GUID per instance that never changes after construction; the batch reply also uses
        /// it as deviceName.
        /// </summary>
        public string DeviceId { get; private set; } = Guid.NewGuid().ToString();
        public List<FakeApplication> DetectedApp { get; } = new List<FakeApplication>();

        public FakeDevice()
        {
            // Uses the first eight characters of a new GUID, giving "FakeDevice-" followed by
            // eight hex digits.
            DeviceName = "FakeDevice-" + Guid.NewGuid().ToString().Substring(0, 8);
        }

        public FakeDevice(string deviceName)
        {
            DeviceName = deviceName;
        }

        /// <summary>
        /// Names the device as the parameterless constructor does, then adds appCount apps through
        /// AddFakeApps.
        /// </summary>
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

        /// <summary>
        /// Adds without checking for duplicates; the new app gets a random version and AppId.
        /// </summary>
        public void AddFakeApp(string name)
        {
            var app = new FakeApplication(name);
            DetectedApp.Add(app);
        }

        /// <summary>
        /// Adds the given instances as they are, duplicates included; a null list throws when the
        /// foreach starts.
        /// </summary>
        public void AddFakeApps(List<FakeApplication> apps)
        {
            foreach (var app in apps)
            {
                DetectedApp.Add(app);
            }
        }

        /// <summary>
        /// Adds exactly count apps; a count of zero or less adds none. In well-known mode, names
        /// are drawn at random from WellknownApp, and the draw is repeated up to 20 times to find
        /// one not yet in DetectedApp. If all 20 draws hit existing names, the last one is added
        /// anyway. Otherwise each app gets a FakeApp- name built from its GUID.
        /// </summary>
        public void AddFakeApps(int count, bool wellknownApp)
        {
            // Masking the tick count with int.MaxValue keeps its low 31 bits, so the seed is never
            // negative and the cast cannot overflow.
            var random = new Random((int)(DateTime.Now.Ticks & int.MaxValue));
            // GetUpperBound(0) is the last valid index, so Next(0, highest + 1) can pick every
            // entry, including the last.
            var wellKnownAppArrayHighestIndex = WellknownApp.wellknownAppNames.GetUpperBound(0);
            for (var i = 0; i < count; i++)
            {
                FakeApplication fakeApp;
                if (wellknownApp)
                {
                    var maxAttempts = 0;
                    do
                    {
                        fakeApp = new FakeApplication(WellknownApp.wellknownAppNames[random.Next(0, wellKnownAppArrayHighestIndex + 1)]);
                        maxAttempts++;
                        //Check to make sure that the app being added isn't already in the variable
                        if (!DetectedApp.Contains(fakeApp))
                        {
                            // Contains uses FakeApplication.Equals, so a name that differs only in
                            // case counts as already present.
                            break;
                        }
                    }
                    while (maxAttempts < 20);
                }
                else
                {
                    fakeApp = new FakeApplication();
                }
                // fakeApp is always assigned by this point, because the do loop runs at least
                // once.
                DetectedApp.Add(fakeApp);
            }
        }

        //This method takes in an index, that index is used within the WellKnownAppNames variable
        public void AddWellKnownFakeApp(int index)
        {
            // An index outside the array throws IndexOutOfRangeException; no duplicate check is
            // made and the version is random.
            var app = new FakeApplication(WellknownApp.wellknownAppNames[index]);
            DetectedApp.Add(app);
        }

        /// <summary>
        /// Returns the inside of a JSON object without braces, which callers add. Values are
        /// inserted without escaping, so names must not contain double quotes or backslashes if the
        /// JSON is to stay valid.
        /// </summary>
        public string GetJson()
        {
            return $"\"id\": \"{DeviceId}\",\"deviceName\": \"{DeviceName}\"";
        }

        public override string ToString()
        {
            return DeviceName;
        }
    }

    /// <summary>
    /// An app entry for the fake proxy. Equality looks only at DisplayName, ignoring case, so
    /// List.Contains treats apps with the same name as one.
    /// </summary>
    public class FakeApplication : IEquatable<FakeApplication>
    {
        public string AppId { get; private set; } = Guid.NewGuid().ToString();
        public string DisplayName { get; private set; } = String.Empty;
        public string Version { get; private set; } = String.Empty;
        /// <summary>
        /// SizeInByte and DeviceCount are set by no constructor, so they stay 0.
        /// </summary>
        public long SizeInByte { get; private set; }
        public int DeviceCount { get; private set; }
        
        public FakeApplication()
        {
            // Each instance seeds its own Random from the clock, so apps built within the same
            // clock tick get the same seed and therefore the same version string.
            var random = new Random((int)(DateTime.Now.Ticks & int.MaxValue));
            DisplayName = "FakeApp-" + AppId;
            // Next's upper bound is exclusive, so the four parts range over 1–17, 1–119, 50–999
            // and 100–699, giving for example 5.42.318.207.
            Version = $"{random.Next(1, 18)}.{random.Next(1, 120)}.{random.Next(50, 1000)}.{random.Next(100, 700)}";
        }

        public FakeApplication(string appName)
        {
            var random = new Random((int)(DateTime.Now.Ticks & int.MaxValue));
            // AppId keeps the GUID from its initialiser.
            DisplayName = appName;
            Version = $"{random.Next(1, 18)}.{random.Next(1, 120)}.{random.Next(50, 1000)}.{random.Next(100, 700)}";
        }

        /// <summary>
        /// Takes all three values as given, with no checks; AppId replaces the generated GUID.
        /// </summary>
        public FakeApplication(string appName, string appVersion, string appId)
        {
            DisplayName = appName;
            Version = appVersion;
            AppId = appId;
        }

        /// <summary>
        /// Uses string.Compare with ignoreCase true, so "Git" and "GIT" are equal even when their
        /// versions or ids differ. A null other is never equal.
        /// </summary>
        public bool Equals(FakeApplication other)
        {
            if (other == null)
            {
                return false;
            }

            return string.Compare(this.DisplayName, other.DisplayName, true) == 0;
        }

        /// <summary>
        /// sizeInByte is written as a bare number, which is 0 here. deviceCount is always 1,
        /// whatever DeviceCount holds. Values are not escaped.
        /// </summary>
        public string GetJson()
        {
            return $"\"id\": \"{AppId}\"," +
                    "\"displayName\": \"" + DisplayName + "\"," +
                    $"\"version\": \"{Version}\"," +
                    $"\"sizeInByte\": {SizeInByte}," +
                    "\"deviceCount\": 1";
        }

        public override string ToString()
        {
            return DisplayName + " " + Version;
        }
    }

    /// <summary>
    /// Pool of display names read by AddFakeApps and AddWellKnownFakeApp.
    /// </summary>
    internal static class WellknownApp
    {
        /// <summary>
        /// Order matters to AddWellKnownFakeApp, whose index selects an entry directly, so
        /// inserting or removing names changes which name each index yields. Some entries end in a
        /// space, which under Equals makes them differ from the same name without it.
        /// </summary>
        internal static readonly string[] wellknownAppNames = new string[]
        {
            "SyncBackFree",
            "8x8 Work",
            "CutePDF Writer",
            "Adobe Acrobat DC",
            "Adobe Acrobat Reader DC",
            "Adobe Air",
            "Adobe Digital Editions",
            "Adobe Lightroom",
            "AdoptOpenJDK JRE with Hotspot 8",
            "AdoptOpenJDK JRE with Eclipse OpenJ9 8",
            "AdoptOpenJDK JRE with Hotspot 11",
            "AdoptOpenJDK JRE with Eclipse OpenJ9 11",
            "AdoptOpenJDK JDK with Hotspot 11",
            "Amazon WorkSpaces",
            "Amazon Corretto 8",
            "PDF Split And Merge",
            "Apache Tomcat 6",
            "Apache Tomcat 7",
            "Apache Tomcat 8",
            "Apache Tomcat 8.5",
            "Apache Tomcat 9",
            "OpenOffice",
            "AirServer Universal",
            "Apple Application Support",
            "Apple Bonjour",
            "Apple iCloud",
            "Apple iTunes",
            "Apple Mobile Device Support",
            "Apple Quicktime",
            "Apple Safari",
            "Apple Software Update",
            "Articulate 360",
            "GPL Ghostscript",
            "HipChat",
            "Audacity",
            "Autodesk Design Review",
            "Bandicam",
            "Bandicut",
            "ClickShare Launcher",
            "PhraseExpress",
            "DisplayFusion",
            "FlashBack Express",
            "Blue Jeans Outlook Addin",
            "BlueJeans",
            "Allway Sync",
            "Box Drive",
            "Box For Office",
            "BoxSync",
            "BoxTools",
            "CDBurnerXP",
            "Cisco AnyConnect Secure Mobility Client",
            "Cisco AnyConnect AMP Enabler Module",
            "Cisco AnyConnect Diagnostics and Reporting Tool",
            "Cisco AnyConnect ISE Posture Module",
            "Cisco AnyConnect Network Access Manager",
            "Cisco AnyConnect Network Visibility Module",
            "Cisco AnyConnect Posture Module",
            "Cisco AnyConnect Start Before Login Module",
            "Cisco AnyConnect Umbrella Roaming Security Module",
            "Cisco AnyConnect Web Security Module",
            "Cisco Jabber",
            "Cisco WebEx Meetings",
            "Cisco WebEx Productivity Tools",
            "Cisco WebEx Teams",
            "Citrix Files",
            "Citrix HDX RealTime Media Engine",
            "Citrix Receiver",
            "Citrix Receiver LTSR",
            "Citrix Workspace",
            "Royal TS 3",
            "Royal TS 4",
            "Royal TS 5",
            "MinuteTraq",
            "CPUID CPU-Z",
            "Remote Desktop Manager Enterprise",
            "Remote Desktop Manager Free",
            "DisplayLink",
            "Docker for Windows",
            "KeePass v1",
            "KeePass v2",
            "Paint.NET",
            "Dropbox",
            "Egnyte Connect",
            "ESET Endpoint Security 6",
            "ESET Endpoint Security 7",
            "ESET File Security 6",
            "ESET File Security 7",
            "ESET Remote Administrator Agent ",
            "Evernote",
            "FastStone Capture",
            "VelverenCrypto Prevent",
            "Foxit PhantomPDF",
            "Foxit Reader",
            "JAWS",
            "Garmin Express",
            "GanttProject",
            "PeaZip",
            "TightVNC",
            "TightVNC Viewer",
            "Google Chrome",
            "Google Drive File Stream",
            "Google Earth Pro",
            "Google Picasa",
            "XnView",
            "Jabra Direct",
            "Greenshot",
            "SnapGene Viewer",
            "HandBrake",
            "Huddle",
            "7-Zip",
            "VitalSource Bookshelf",
            "Inkscape",
            "IrfanView",
            "IZArc",
            "Classic Shell",
            "TreeSize Free",
            "K-Lite Mega Codec Pack",
            "K-Lite Basic Codec Pack",
            "K-Lite Full Codec Pack",
            "K-Lite Standard Codec Pack",
            "Attendant Pro",
            "Screenpresso",
            "Lenovo System Update",
            "AutoHotkey",
            "ImgBurn",
            "LastPass",
            "LogMeIn Client",
            "GoToMeeting",
            "WinSCP",
            "Malwarebytes",
            "Solstice Client",
            "MicroDicom Viewer",
            "Microsoft .NET Core Runtime",
            "Microsoft .NET Core SDK",
            "Microsoft .NET Core Runtime and Hosting Bundle",
            "Microsoft Azure CLI",
            "Microsoft Azure Storage Explorer",
            "Microsoft Edge",
            "Microsoft EMET",
            "Microsoft Mouse and Keyboard Center ",
            "Microsoft Power BI Desktop",
            "Microsoft PowerToys",
            "Microsoft SQL Server Management Studio 16",
            "Microsoft SQL Server Management Studio 17",
            "Microsoft SQL Server Management Studio 18",
            "Microsoft SQL Management Studio",
            "Microsoft SQL Server Report Services Studio 18",
            "Microsoft SQL Server Reporting Services 2017",
            "Microsoft Teams",
            "Microsoft Visual C++ 2015-2019 Redistributable ",
            "Nitro Pro 11",
            "Nitro Pro 12",
            "Nitro Pro 13",
            "Nitro Pro Enterprise 11",
            "Nitro Pro Enterprise 12",
            "Nitro Pro Enterprise 13",
            "Nmap",
            "Node.js LTS",
            "Node.js 10 LTS",
            "Node.js 12 LTS",
            "Notepad++",
            "Opera",
            "Oracle Java 7",
            "Oracle Java 8",
            "Oracle Java SE Development Kit 8 ",
            "Oracle VM VirtualBox 5",
            "Oracle VM VirtualBox 6",
            "PDF24 Creator",
            "PDFCreator",
            "Archi",
            "Pidgin",
            "CCleaner",
            "MapInfo Pro",
            "PKZip",
            "Plantronics Hub",
            "Plex Media Player",
            "Poll Everywhere",
            "ProjectLibre",
            "Python 3.8",
            "R For Windows",
            "RealPlayer",
            "RealVNC",
            "VNC Enterprise",
            "RingCentral Phone",
            "RingCentral Meetings",
            "RISAConnection",
            "RISA-3D",
            "Terminals",
            "RStudio",
            "Beyond Compare",
            "ShareX",
            "GoodSync",
            "RoboForm",
            "Programmer's Notepad",
            "PuTTY",
            "Slack",
            "WebDrive",
            "Splunk Universal Forwarder 7",
            "Splunk Universal Forwarder 8",
            "Airsquirrels Reflector Teacher",
            "Camtasia 2018",
            "Camtasia 2019",
            "Camtasia 2020",
            "TeamViewer 11",
            "TeamViewer 12",
            "TeamViewer 13",
            "TeamViewer 14",
            "TeamViewer 15",
            "Progress TestStudio 2017",
            "Progress TestStudio 2018",
            "Progress TestStudio 2019",
            "LibreOffice",
            "Gimp",
            "Git",
            "Wireshark",
            "WinMerge",
            "FileZilla Client",
            "TortoiseGit",
            "TortoiseSVN",
            "OCZ SSD Utility",
            "PDF-XChange Editor",
            "PDF-XChange PRO",
            "SketchUp Make 2016",
            "SketchUp Make 2017",
            "SketchUp Pro 2019",
            "SketchUp Pro 2020",
            "UltraVNC",
            "VLC Media Player",
            "Vivaldi",
            "WinRAR",
            "VMware Horizon Client",
            "VMware Remote Console",
            "VMware Tools",
            "VMware Workstation 10",
            "VMware Workstation 11",
            "VMware Workstation Pro 12",
            "VMware Workstation Pro 14",
            "VMware Workstation Pro 15",
            "VMware Workstation Player 12",
            "VMware Workstation Player 14",
            "VMware Workstation Player 15",
            "WinZip 19",
            "WinZip 20",
            "WinZip 23",
            "WinZip 24",
            "Charles",
            "XMind",
            "Yahoo! Messenger",
            "Zoom Meetings",
            "Zoom Outlook Plugin",
            "Zoom Skype for Business Plugin"
        };
    }
}
