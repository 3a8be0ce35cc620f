/*
 * Models an Intune Win32 line-of-business app as Graph JSON. It brings together the upload state,
 * icon, MSI data, OS minimums, detection and requirement rules, install experience and return
 * codes from the other types. The constructor sets only the type tag, so every nested object and
 * array stays null until the caller assigns it. GetDefaultReturnCodes supplies a ready set of
 * return codes.
 */
using System;
using Newtonsoft.Json;

namespace CyraTia
{
    public class Win32LoBApp
    {
        /// <summary>
        /// With no JsonProperty name, this is written under the key odatacontext.
        /// </summary>
        public string odatacontext { get; set; }//"#deviceAppManagement/$metadata#mobileApps/$entity",
        
        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }//"#microsoft.graph.win32LobApp",
        
        public string id { get; set; }//"bfad7a25-3cbd-4ad8-9e71-91d84dbde325",
        public string displayName { get; set; }//"MS Test Alt",
        public string description { get; set; }//"MS Test Alt Publisher",
        public string publisher { get; set; }//"null",
        public MimeContent largeIcon { get; set; } //instance of MimeContent as value is base64string + type has a variable
        public DateTime createdDateTime { get; set; }//":"2019-08-09T18:46:11.443Z",
        public DateTime lastModifiedDateTime { get; set; }//"2019-08-15T17:56:09.9871141Z",
        public bool isFeatured { get; set; }//false,
        public string privacyInformationUrl { get; set; }//"null",
        public string informationUrl { get; set; }//"null",
        public string owner { get; set; }//"Service administrator",
        public string developer { get; set; }//"Service administrator",
        public string notes { get; set; }//"null",
        /// <summary>
        /// Reuses the content-file enum. Without the Include attribute, a success value of 0
        /// follows the serializer's default-value setting.
        /// </summary>
        public MobileAppContentFile.mobileAppContentFileUploadState uploadState { get; set; }
        public MobileAppPublishingState publishingState { get; set; }//""notPublished",
        public bool isAssigned { get; set; }//false,
        public string[] roleScopeTagIds { get; set; }//["1"],
        public int dependentAppCount { get; set; }//0,
        public string committedContentVersion { get; set; }//"1.0.0.0",
        public string fileName { get; set; }//"setup.intunewin?sig=<signature>&st=2019-08-15T17%3A53%3A14Z&se=2019-08-17T18%3A03%3A14Z&sp=r&sv=2018-03-28&sr=b",
        public long size { get; set; }//187661288,
        public string installCommandLine { get; set; }//"Setup.exe /S"
        public string uninstallCommandLine { get; set; }//"Setup.exe /uninstall"
        /// <summary>
        /// Serialized as flag names: the sample 5 is x86 (1) plus arm (4), written as "x86, arm".
        /// </summary>
        public WindowsArchitecture applicableArchitectures { get; set; }//5
        public int minimumFreeDiskSpaceInMB { get; set; }//1
        public int minimumMemoryInMB { get; set; }//100
        public int minimumNumberOfProcessors { get; set; }//1
        public int minimumCpuSpeedInMHz { get; set; }//1
        public Win32LobAppMsiInformation msiInformation { get; set; }//null",
        public string setupFilePath { get; set; }//"setup.exe",
        public MinimumSupportedOperatingSystem minimumSupportedOperatingSystem { get; set; }//{"@odata.type":"microsoft.graph.windowsMinimumOperatingSystem","v8_0":false,"v8_1":false,"v10_0":false,"v10_1607":false,"v10_1703":false,"v10_1709":false,"v10_1803":false,"v10_1809":false,"v10_1903":true},
        /// <summary>
        /// Json.NET writes each element by its runtime type, so a PowerShellScriptDetectionRule
        /// entry emits its own properties even though the array is typed as the empty base.
        /// </summary>
        public DetectionRule[] detectionRules { get; set; }//"detectionRules":[{"@odata.type":"#microsoft.graph.win32LobAppFileSystemDetection","path":"C:\\Program Files\\Notepad++","fileOrFolderName":"notepad++.exe","check32BitOn64System":true,"detectionType":"exists","operator":"notConfigured","detectionValue":null}],
        public Win32LobAppRequirement[] requirementRules { get; set; }//[{"operator":"greaterThanOrEqual","detectionValue":"100"}],
        public InstallExperience installExperience { get; set; }
        public Win32LobAppReturnCode[] returnCodes { get; set; }

        /// <summary>
        /// Names are written exactly as declared, including the capital first letter.
        /// </summary>
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum MobileAppPublishingState
        {
            NotPublished,
            Processing,
            Published
        }

        /// <summary>
        /// Each named member is a separate bit so values can be OR-ed together; None is 0, the
        /// value with no bit set.
        /// </summary>
        [Flags]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum WindowsArchitecture
        {
            None,
            x86 = 1,
            x64 = 2,
            arm = 4,
            Neutral = 8,
            arm64 = 16,
        }

        /// <summary>
        /// Builds a new array on each call, so a caller can change its copy without affecting
        /// others. The five entries map 0 and 1707 to success, 3010 to softReboot, 1641 to
        /// hardReboot and 1618 to retry.
        /// </summary>
        public static Win32LobAppReturnCode[] GetDefaultReturnCodes()
        {
            return new Win32LobAppReturnCode[]
                {
                    new Win32LobAppReturnCode(){returnCode = 0, type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.success},
                    new Win32LobAppReturnCode(){returnCode = 1707, type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.success},
                    new Win32LobAppReturnCode(){returnCode = 3010, type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.softReboot},
                    new Win32LobAppReturnCode(){returnCode = 1641, type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.hardReboot},
                    new Win32LobAppReturnCode(){returnCode = 1618, type = Win32LobAppReturnCode.Win32LobAppReturnCodeType.retry}
                };
        }

        //constructors
        public Win32LoBApp()
        {
            // Only the type tag is set here, so returnCodes stays null unless assigned, for
            // example from GetDefaultReturnCodes.
            odatatype = "#microsoft.graph.win32LobApp";
        }
    }
}
