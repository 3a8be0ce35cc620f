/*
 * Serializes usage data to indented JSON and posts it, along with heartbeats, to a catalog URL
 * keyed by customer id, filtering which properties get written. Send gathers the property names
 * that each usage object marks for serialization. PruneTelemetry turns those names into an include
 * list on a fresh IgnorePropertiesResolver and attaches it to the shared serializer settings,
 * where it decides for each property whether it is written. When LimitTelemetry is set, the
 * include list is cut down to the mandatory names. The machine identifier is a SHA-256 hash of
 * hardware ids read through WMI.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Management;
using System.Net.Http;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using AlroRex.Net;
using VellaRix;
using TordeNia.Telemetry;

namespace AlroRex.Telemetry
{
    public class Telemetry
    {
        /// <summary>
        /// Equality ignores case using a culture-sensitive comparison. GetHashCode lowercases
        /// first, so names that differ only in case get the same hash, as Intersect needs.
        /// </summary>
        public class CaseAgnosticComparer : IEqualityComparer<string>
        {
            public bool Equals(string x, string y)
            {
                return string.Compare(x, y, true) == 0;
            }

            public int GetHashCode(string obj)
            {
                return obj.ToLower().GetHashCode();
            }
        }

        /// <summary>
        /// Decides for each property, by its JSON name and ignoring case, whether it is serialized.
        /// The include set acts as an allow-list only when it is non-empty. The ignore set is
        /// applied last and wins over an include match.
        /// </summary>
        public class IgnorePropertiesResolver : DefaultContractResolver
        {
            private readonly HashSet<string> _ignoreProps;
            private readonly HashSet<string> _includeProps;

            public IgnorePropertiesResolver()
            {
                _ignoreProps = new HashSet<string>();
                _includeProps = new HashSet<string>();
            }

            public IgnorePropertiesResolver(IEnumerable<string> propNamesToIgnore,
                IEnumerable<string> propNamesToInclude)
            {
                _ignoreProps = new HashSet<string>(propNamesToIgnore);
                _includeProps = new HashSet<string>(propNamesToInclude);
            }

            /// <summary>
            /// PruneTelemetry leaves this false when no name survives filtering, and Send then
            /// posts nothing.
            /// </summary>
            public bool HasIncludeProperties => _includeProps.Any();

            public void UpdateIgnoredProperties(IEnumerable<string> propNamesToIgnore)
            {
                // The set is replaced rather than merged: it is cleared before the new names are
                // added.
                _ignoreProps.Clear();

                foreach (var prop in propNamesToIgnore)
                {
                    _ignoreProps.Add(prop);
                }
            }

            public void UpdateIncludeProperties(IEnumerable<string> propNamesToInclude)
            {
                _includeProps.Clear();

                foreach (var prop in propNamesToInclude)
                {
                    _includeProps.Add(prop);
                }
            }

            /// <summary>
            /// Example: with include {"intuneenabled"} and an empty ignore set, a property named
            /// IntuneEnabled gets ShouldSerialize true and every other property gets false. With
            /// both sets empty, the base behaviour is left untouched. Nested types are resolved
            /// with the same sets, so a container property must itself be included for its children
            /// to be reached.
            /// </summary>
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                var property = base.CreateProperty(member, memberSerialization);

                if (_includeProps.Any(str => str.Equals(property.PropertyName, StringComparison.OrdinalIgnoreCase)))
                {
                    property.ShouldSerialize = _ => true;
                }
                else if (_includeProps.Any())
                {
                    property.ShouldSerialize = _ => false;
                }

                if (_ignoreProps.Any(str => str.Equals(property.PropertyName, StringComparison.OrdinalIgnoreCase)))
                {
                    property.ShouldSerialize = _ => false;
                }

                return property;
            }
        }

        /// <summary>
        /// These settings are shared across calls. PruneTelemetry swaps their ContractResolver
        /// before each serialization, and null values are left out of the output.
        /// </summary>
        private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
            {NullValueHandling = NullValueHandling.Ignore, Formatting = Formatting.Indented, DateFormatHandling = DateFormatHandling.IsoDateFormat};

        /// <summary>
        /// These are the lowercased names allowed through when LimitTelemetry is on. Distinct drops
        /// repeats, such as LastSync, which is listed three times.
        /// </summary>
        private readonly List<string> _mandatoryTelemetry =
            new List<string>
            {
                nameof(PublisherUsage.ApplicationsEnabled).ToLower(),
                nameof(PublisherUsage.IntuneEnabled).ToLower(),
                nameof(PublisherUsage.WsusBuild).ToLower(),
                nameof(PublisherUsage.VersionReported).ToLower(),
                nameof(PublisherUsage.SccmBuild).ToLower(),
                nameof(PublisherUsage.SccmConsoleBuild).ToLower(),
                nameof(PublisherUsage.NextSync).ToLower(),
                nameof(UsageData.LastSync).ToLower(),
                nameof(PublisherUsage.IntuneUsageData).ToLower(),
                nameof(PublisherUsage.ConfigMgrUsageData).ToLower(),
                nameof(IntuneUsage.TenantFriendlyName).ToLower(),
                nameof(IntuneUsage.TenantID).ToLower(),
                nameof(UsageData.LastSync).ToLower(),
                nameof(IntuneUsage.IntuneDeviceCountActive).ToLower(),
                nameof(IntuneUsage.IntuneDeviceCountRaw).ToLower(),
                nameof(ConfigMgrUsage.SupportId).ToLower(),
                nameof(PublisherUsage.ApplicationsEnabled).ToLower(),
                nameof(PublisherUsage.SccmBuild).ToLower(),
                nameof(PublisherUsage.SccmConsoleBuild).ToLower(),
                nameof(ConfigMgrUsage.ConfigMgrDeviceCountActive).ToLower(),
                nameof(ConfigMgrUsage.ConfigMgrDeviceCountRaw).ToLower(),
                nameof(UsageData.LastSync).ToLower(),
                nameof(PublisherUsage.CertPinningError).ToLower(),
                nameof(PublisherUsage.CertValidationErrors).ToLower(),
                nameof(PublisherUsage.SignatureValidationError).ToLower(),
                nameof(PublisherUsage.CloudAttached).ToLower(),
                nameof(PublisherUsage.ConfigApiStarted).ToLower(),
                nameof(PublisherUsage.ConfigApiAccessible).ToLower(),
            }.Distinct().ToList();

        /// <summary>
        /// It starts with empty sets, so HasIncludeProperties stays false until PruneTelemetry
        /// replaces it.
        /// </summary>
        private IgnorePropertiesResolver _telemetryContractResolver = new IgnorePropertiesResolver();

        public Telemetry(string customerID, IUploader uploader, bool limitTelemetry)
        {
            CustomerID = customerID; //unique id of the client/customer in the upload database
            Uploader = uploader;
            LimitTelemetry = limitTelemetry;
            // The uuid overload then overwrites this value, but GetMachineIdentifier has still run
            // its WMI queries.
            UUID = GetMachineIdentifier();
        }

        public Telemetry(string customerID, IUploader uploader, bool limitTelemetry, string uuid) : this(customerID,
            uploader, limitTelemetry)
        {
            UUID = uuid;
        }

        public bool LimitTelemetry { get; }
        public string UUID { get; private set; }
        private string CustomerID { get; }
        private IUploader Uploader { get; }

        /// <summary>
        /// Takes the first Win32_ComputerSystemProduct UUID, trims it and returns its SHA-256 hash
        /// as lowercase hex with the dashes removed. An empty UUID falls back to hashing the
        /// baseboard serial number and processor id.
        /// </summary>
        public static string GetMachineIdentifier()
        {
            string guid = "";

            using (ManagementObjectSearcher searcher =
                new ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct"))
            {
                foreach (ManagementObject os in searcher.Get())
                {
                    guid = os["UUID"].ToString().Trim();
                    break;
                }
            }

            if (String.IsNullOrEmpty(guid))
            {
                return GetMachineIdentifierWithFallback();
            }

            using (SHA256 sha256Hash = SHA256.Create())
            {
                string hash = BitConverter.ToString(sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(guid)))
                    .Replace("-", "").ToLower();
                return hash;
            }
        }

        public bool Send(PublisherUsage publisherUsage)
        {
            // Nothing is sent, and true is returned, when neither the publisher nor any Intune or
            // ConfigMgr entry has properties marked for serialization.
            if (publisherUsage.PropertiesToSerialize.Any() ||
                publisherUsage.IntuneUsageData.Any(i => i.PropertiesToSerialize.Any()) ||
                publisherUsage.ConfigMgrUsageData.Any(i => i.PropertiesToSerialize.Any()))
            {
                // Child property names go into one list because the resolver filters nested
                // objects by the same set of names.
                var propToSend = publisherUsage.PropertiesToSerialize.Concat(publisherUsage.IntuneUsageData?.ToList()
                        .SelectMany(i => i.PropertiesToSerialize).Distinct())
                    .Concat(publisherUsage.ConfigMgrUsageData?.ToList().SelectMany(i => i.PropertiesToSerialize)
                        .Distinct()).ToList();
                // The collection property names are added too. Without them the lists themselves
                // would be excluded, and none of their marked child properties would be written.
                if (publisherUsage.IntuneUsageData.Any(iud => iud.PropertiesToSerialize.Any()))
                    propToSend.Add(nameof(PublisherUsage.IntuneUsageData));
                if (publisherUsage.ConfigMgrUsageData.Any(cud => cud.PropertiesToSerialize.Any()))
                    propToSend.Add(nameof(PublisherUsage.ConfigMgrUsageData));

                PruneTelemetry(propToSend);

                // This is false when limiting removed every name, for example when only a
                // non-mandatory property changed. That case also returns true without posting or
                // resetting anything.
                if (_telemetryContractResolver.HasIncludeProperties)
                {
                    try
                    {
                        var jsonContent = JsonConvert.SerializeObject(publisherUsage, _jsonSettings);

                        try
                        {
                            var httpContent = new StringContent(jsonContent, Encoding.UTF8, "application/json");

                            // Heartbeats go to the same URL. The customer id is appended as the id
                            // query value.
                            Uploader.Post(PelbeFen.Enums.PaidCatalogUrl + $"?id={CustomerID}", httpContent);

                            // Properties are reset only after Post returns without throwing. On
                            // failure, false is returned and this method leaves the marked
                            // properties as they were for the next call.
                            publisherUsage.ResetProperties();
                        }
                        catch (HttpRequestException ex)
                        {
                            Logger.WriteException("while sending usage data", ex);
                            return false;
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteException("while sending usage data", ex);
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteException("while serializing usage data", ex);
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Calls to this method are compiled only in DEBUG builds. It writes the payload next to
        /// the executing assembly, and it logs any failure instead of throwing.
        /// </summary>
        [Conditional("DEBUG")]
        private void WriteOutLastTelemetryPayload(string jsonContent)
        {
            try
            {
                Logger.Write(
                    $"Writing out last telemetry payload to {Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)} with {jsonContent.Length} bytes",
                    Logger.Severity.Debug);

                File.WriteAllText(
                    Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                        "lastTelemetryPayload.json"), jsonContent);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while writing out last telemetry payload", ex);
            }
        }


        /// <summary>
        /// Builds the JSON body by string formatting, with a 24-hour timestamp and no zone marker.
        /// Exceptions from Post are not caught here, so the caller handles them; HeartBeat logs
        /// them.
        /// </summary>
        public void SendHeartbeat(DateTime heartbeat)
        {
            var content =
                new StringContent($"{{\"heartbeat\": \"{heartbeat:yyyy-MM-dd HH:mm:ss}\"}}", Encoding.UTF8,
                    "application/json");

            Uploader.Post(PelbeFen.Enums.PaidCatalogUrl + $"?id={CustomerID}", content);
        }

        /// <summary>
        /// Joins the first baseboard serial number with the first processor id, then hashes the
        /// result into the same lowercase hex format that GetMachineIdentifier uses.
        /// </summary>
        private static string GetMachineIdentifierWithFallback()
        {
            string mainboardSerialNumber = "";
            string processorId = "";

            using (ManagementObjectSearcher searcher =
                new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard"))
            {
                foreach (ManagementObject wmi in searcher.Get())
                {
                    mainboardSerialNumber = wmi["SerialNumber"].ToString().Trim();
                    break;
                }
            }

            using (ManagementObjectSearcher searcher =
                new ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor"))
            {
                foreach (ManagementObject wmi in searcher.Get())
                {
                    processorId = wmi["ProcessorId"].ToString().Trim();
                    break;
                }
            }

            string guid = mainboardSerialNumber + processorId;
            using (SHA256 sha256Hash = SHA256.Create())
            {
                guid = BitConverter.ToString(sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(guid)))
                    .Replace("-", "").ToLower();
            }

            return guid;
        }

        /// <summary>
        /// Puts a backslash before quotes, backslashes and percent signs. NUL, backspace, newline,
        /// carriage return, tab and Ctrl-Z become \0, \b, \n, \r, \t and \Z. For example, it's
        /// becomes it\'s.
        /// </summary>
        private static string MySQLEscape(string str)
        {
            return Regex.Replace(str, @"[\x00'""\b\n\r\t\cZ\\%]", (match) =>
            {
                var v = match.Value;

                switch (v)
                {
                    case "\x00":
                        return @"\0";
                    case "\b":
                        return @"\b";
                    case "\n":
                        return @"\n";
                    case "\r":
                        return @"\r";
                    case "\t":
                        return @"\t";
                    case "\u001A":
                        return @"\Z";
                    default:
                        return $@"\{v}";
                }
            });
        }

        /// <summary>
        /// A new resolver is created on every call because Json.NET's DefaultContractResolver
        /// caches contracts per instance. Reusing one would keep the ShouldSerialize choices made
        /// on its first use.
        /// </summary>
        private void PruneTelemetry(List<string> propToSend)
        {
            _telemetryContractResolver = new IgnorePropertiesResolver();
            if (LimitTelemetry)
            {
                // Intersect yields items from the mandatory list, so the names arrive lowercased,
                // and CreateProperty matches them ignoring case. For example, propToSend
                // {IntuneEnabled, Foo} gives the include set {intuneenabled}.
                _telemetryContractResolver.UpdateIncludeProperties(_mandatoryTelemetry.Intersect(propToSend,
                    new CaseAgnosticComparer()));
            }
            else
            {
                _telemetryContractResolver.UpdateIncludeProperties(propToSend);
            }

            // The resolver is installed on the shared settings so that the next SerializeObject
            // call in Send uses it.
            _jsonSettings.ContractResolver = _telemetryContractResolver;
        }
    }
}
