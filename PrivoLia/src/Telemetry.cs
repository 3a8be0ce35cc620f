/*
 * Builds and uploads a customer's usage telemetry and heartbeats, tagged with a hashed hardware
 * identifier. Send gathers the property names flagged on a PublisherUsage and on its Intune and
 * ConfigMgr child entries. PruneTelemetry then narrows these names to a whitelist when
 * LimitTelemetry is set and installs a fresh IgnorePropertiesResolver into the shared serializer
 * settings, so only those names are written to JSON. The JSON goes through the IUploader to the
 * customer's catalog URL, and the usage flags are reset only after a successful post.
 * SendHeartbeat posts a one-field timestamp document to the same URL.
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
using SolreLin;
using VellaRix;
using TordeNia.Telemetry;
using TorvaVel;
using AlroRex.Net;
using CafConstants = TordeNia.CafConstants;

namespace PrivoLia
{
    public class Telemetry
    {
        /// <summary>
        /// Reused on every call; PruneTelemetry replaces its ContractResolver each time. Nulls are
        /// omitted and dates use the Microsoft "\/Date(ms)\/" form.
        /// </summary>
        private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore,
            Formatting = Formatting.Indented,
            DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
        };

        /// <summary>
        /// Lower-cased names that are allowed through when LimitTelemetry is on. Some names appear
        /// more than once in the initializer, and Distinct removes the repeats. Matching against
        /// this list ignores case.
        /// </summary>
        private readonly List<string> _mandatoryTelemetry = new List<string>
        {
            nameof(CafConstants.ApplicationsEnabled).ToLower(),
            nameof(CafConstants.IntuneEnabled).ToLower(),
            nameof(CafConstants.WsusBuild).ToLower(),
            nameof(CafConstants.VersionReported).ToLower(),
            nameof(CafConstants.SccmBuild).ToLower(),
            nameof(CafConstants.SccmConsoleBuild).ToLower(),
            nameof(CafConstants.NextSync).ToLower(),
            nameof(CafConstants.LastSync).ToLower(),
            nameof(CafConstants.IntuneUsageData).ToLower(),
            nameof(CafConstants.ConfigMgrUsageData).ToLower(),
            nameof(CafConstants.TenantFriendlyName).ToLower(),
            nameof(CafConstants.TenantID).ToLower(),
            nameof(CafConstants.LastSync).ToLower(),
            nameof(CafConstants.IntuneDeviceCountActive).ToLower(),
            nameof(CafConstants.IntuneDeviceCountRaw).ToLower(),
            nameof(CafConstants.SupportId).ToLower(),
            nameof(CafConstants.ApplicationsEnabled).ToLower(),
            nameof(CafConstants.SccmBuild).ToLower(),
            nameof(CafConstants.SccmConsoleBuild).ToLower(),
            nameof(CafConstants.ConfigMgrDeviceCountActive).ToLower(),
            nameof(CafConstants.ConfigMgrDeviceCountRaw).ToLower(),
            nameof(CafConstants.LastSync).ToLower(),
            nameof(CafConstants.CertPinningError).ToLower(),
            nameof(CafConstants.CertValidationErrors).ToLower(),
            nameof(CafConstants.SignatureValidationError).ToLower(),
            nameof(CafConstants.CloudAttached).ToLower(),
            nameof(CafConstants.ConfigApiStarted).ToLower(),
            nameof(CafConstants.ConfigApiAccessible).ToLower()
        }.Distinct().ToList();

        /// <summary>
        /// Replaced on every Send; its HasIncludeProperties decides whether anything is serialized
        /// at all.
        /// </summary>
        private IgnorePropertiesResolver _telemetryContractResolver = new IgnorePropertiesResolver();


        /// <summary>
        /// Queries WMI for hardware identifiers during construction.
        /// </summary>
        public Telemetry(string customerID, IUploader uploader, bool limitTelemetry)
        {
            CustomerID = customerID;
            Uploader = uploader;
            LimitTelemetry = limitTelemetry;
            UUID = GetMachineIdentifier();
        }

        /// <summary>
        /// The chained constructor still runs the WMI lookup before UUID is overwritten with the
        /// supplied value.
        /// </summary>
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
        /// Returns the SHA-256 of the first trimmed Win32_ComputerSystemProduct UUID as 64
        /// lowercase hex characters, or the board and processor fallback when that UUID is empty.
        /// </summary>
        public static string GetMachineIdentifier()
        {
            var result = "";
            var win32ComputerSystemProduct = new ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct");
            foreach (var obj in win32ComputerSystemProduct.Get())
            {
                result = ((ManagementObject)obj)["UUID"].ToString().Trim();
                break;
            }

            if (string.IsNullOrEmpty(result))
            {
                return GetMachineIdentifierWithFallback();
            }

            using (var sha256 = SHA256.Create())
            {
                // BitConverter yields text like "AB-CD-..."; removing the dashes and lowercasing
                // gives a 64-character hex string.
                result = BitConverter.ToString(sha256.ComputeHash(Encoding.UTF8.GetBytes(result)))
                    .Replace("-", "")
                    .ToLower();
            }

            return result;
        }

        /// <summary>
        /// Returns false only when serialization or upload throws. It returns true when the post
        /// succeeded, when nothing is flagged, or when limited mode filters out every flagged name;
        /// in those last two cases nothing is posted.
        /// </summary>
        public bool Send(PublisherUsage publisherUsage)
        {
            if (publisherUsage.PropertiesToSerialize.Any() ||
                publisherUsage.IntuneUsageData.Any(i => i.PropertiesToSerialize.Any()) ||
                publisherUsage.ConfigMgrUsageData.Any(i => i.PropertiesToSerialize.Any()))
            {
                // Each child list's names are de-duplicated, but repeats across the lists are
                // harmless because the resolver stores names in a HashSet.
                var propToSend = publisherUsage.PropertiesToSerialize
                    .Concat(publisherUsage.IntuneUsageData
                        ?.SelectMany(i => i.PropertiesToSerialize).ToList().Distinct())
                    .Concat(publisherUsage.ConfigMgrUsageData?.SelectMany(i => i.PropertiesToSerialize).ToList()
                        .Distinct()).ToList();

                // The same resolver filters every object in the graph by name, so the list
                // property itself must be included for its entries, and their flagged properties,
                // to be written.
                if (publisherUsage.IntuneUsageData.Any(iud => iud.PropertiesToSerialize.Any()))
                {
                    propToSend.Add(nameof(publisherUsage.IntuneUsageData));
                }

                if (publisherUsage.ConfigMgrUsageData.Any(cud => cud.PropertiesToSerialize.Any()))
                {
                    propToSend.Add(nameof(publisherUsage.ConfigMgrUsageData));
                }

                // Must run before serialization because it installs the resolver that
                // SerializeObject uses through _jsonSettings.
                PruneTelemetry(propToSend);

                // This set is empty when limited mode keeps no whitelisted name; in that case Send
                // posts nothing and returns true.
                if (_telemetryContractResolver.HasIncludeProperties)
                {
                    try
                    {
                        var json = JsonConvert.SerializeObject(publisherUsage, _jsonSettings);
                        // This call exists only in DEBUG builds because of the Conditional
                        // attribute on the method.
                        WriteOutLastTelemetryPayload(json);

                        try
                        {
                            var jsonContent = new StringContent(json, Encoding.UTF8, "application/json");
                            var telemetryURL = License.GetCustomerCatalogUrl(CustomerID);
                            Uploader.Post(telemetryURL, jsonContent);
                            // Flags are cleared only after Post returns without throwing, so a
                            // failed upload keeps them for the next attempt.
                            publisherUsage.ResetProperties();
                        }
                        catch (HttpRequestException e)
                        {
                            Logger.WriteException("while sending usage data", e);
                            return false;
                        }
                        catch (Exception e)
                        {
                            Logger.WriteException("while sending usage data", e);
                            return false;
                        }
                    }
                    catch (Exception e)
                    {
                        // This handler catches serialization failures; upload failures are handled
                        // by the inner handlers before they can reach it.
                        Logger.WriteException("while serializing usage data", e);
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// In other builds the compiler drops calls to this method. The file sits beside the
        /// executing assembly and is overwritten on each send.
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
            catch (Exception e)
            {
                Logger.WriteException("while writing out last telemetry payload", e);
            }
        }

        /// <summary>
        /// The JSON is built by string interpolation with no time-zone marker, so the caller must
        /// pass UTC. A beat at 14:05:09 is written with that time in HH:mm:ss form. Exceptions from
        /// Post propagate to the caller, which HeartBeat catches and logs.
        /// </summary>
        public void SendHeartbeat(DateTime heartbeat)
        {
            var jsonContent =
                new StringContent($"{{\"heartbeat\": \"{heartbeat:yyyy-MM-dd HH:mm:ss}\"}}", Encoding.UTF8,
                    "application/json");
            var updateTimestampURL = License.GetCustomerCatalogUrl(CustomerID);
            Uploader.Post(updateTimestampURL, jsonContent);
        }

        /// <summary>
        /// Concatenates the first base-board serial and the first processor ID, then hashes the
        /// result in the same way as GetMachineIdentifier. If only one of the two values is
        /// present, that value alone is hashed.
        /// </summary>
        private static string GetMachineIdentifierWithFallback()
        {
            var boardSerial = "";
            var processorId = "";

            var win32Board = new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard");
            foreach (var obj in win32Board.Get())
            {
                boardSerial = ((ManagementObject)obj)["SerialNumber"].ToString().Trim();
                break;
            }

            var win32Processor = new ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor");
            foreach (var obj in win32Processor.Get())
            {
                processorId = ((ManagementObject)obj)["ProcessorId"].ToString().Trim();
                break;
            }

            var result = boardSerial + processorId;

            using (var sha256 = SHA256.Create())
            {
                result = BitConverter.ToString(sha256.ComputeHash(Encoding.UTF8.GetBytes(result)))
                    .Replace("-", "")
                    .ToLower();
            }

            return result;
        }

        private static string MySQLEscape(string str)
        {
            return Regex.Replace(str, @"[\x00'""\b\n\r\t\cZ\\%]", match =>
            {
                var v = match.Value;
                switch (v)
                {
                    case "\0":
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
                        return @"\" + v;
                }
            });
        }

        /// <summary>
        /// A new resolver on each call keeps a previous call's include set from carrying over. In
        /// limited mode, for example, propToSend {"TenantID","Foo"} leaves {"tenantid"}, because
        /// Intersect yields elements from the whitelist side. The resolver then matches that name
        /// against the "TenantID" property ignoring case.
        /// </summary>
        private void PruneTelemetry(List<string> propToSend)
        {
            _telemetryContractResolver = new IgnorePropertiesResolver();
            if (LimitTelemetry)
            {
                _telemetryContractResolver.UpdateIncludeProperties(_mandatoryTelemetry.Intersect(propToSend,
                    new CaseAgnosticComparer()));
            }
            else
            {
                _telemetryContractResolver.UpdateIncludeProperties(propToSend);
            }


            // Writing the resolver into the shared settings is what makes the next SerializeObject
            // call apply it.
            _jsonSettings.ContractResolver = _telemetryContractResolver;
        }

        /// <summary>
        /// Equals ignores case and GetHashCode hashes the lower-cased form, so two names that
        /// differ only in letter case usually get the same hash, as Intersect requires.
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
        /// When the include set is not empty, only the named properties are serialized. A name in
        /// the ignore set is always suppressed, even if it is also included.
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

            public IgnorePropertiesResolver(IEnumerable<string> propNamesToIgnore, IEnumerable<string> propNamesToInclude)
            {
                _ignoreProps = new HashSet<string>(propNamesToIgnore);
                _includeProps = new HashSet<string>(propNamesToInclude);
            }
            public bool HasIncludeProperties => _includeProps.Any();

            public void UpdateIgnoredProperties(IEnumerable<string> propNamesToIgnore)
            {
                _ignoreProps.Clear();
                foreach (var propNameToIgnore in propNamesToIgnore)
                {
                    _ignoreProps.Add(propNameToIgnore);
                }
            }

            public void UpdateIncludeProperties(IEnumerable<string> propNamesToInclude)
            {
                _includeProps.Clear();
                foreach (var propNameToInclude in propNamesToInclude)
                {
                    _includeProps.Add(propNameToInclude);
                }
            }

            /// <summary>
            /// Json.NET caches contracts per resolver instance, so these rules are fixed the first
            /// time a type is serialized; this is why PruneTelemetry's fresh instance matters.
            /// Matching ignores case. An included name is forced on, any other name is forced off
            /// when the include set is not empty, and an ignored name is forced off last.
            /// </summary>
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                var property = base.CreateProperty(member, memberSerialization);

                if (_includeProps.Any(str =>
                    str.Equals(property.PropertyName, StringComparison.OrdinalIgnoreCase)))
                {
                    property.ShouldSerialize = _ => true;
                }
                else if (_includeProps.Any())
                {
                    property.ShouldSerialize = _ => false;
                }

                if (_ignoreProps.Any(str =>
                    str.Equals(property.PropertyName, StringComparison.OrdinalIgnoreCase)))
                {
                    property.ShouldSerialize = _ => false;
                }

                return property;
            }
        }
    }
}
