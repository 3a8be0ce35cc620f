/*
 * Holds the program's shared constants, its network endpoint table and its enumerations in one
 * static class, so from outside the class each value is reached as Enums.Member or through a using
 * static directive. Most of the file is data. The working code is four helpers and a
 * registry-backed switch. GetLocalContentAllowedExtensions and
 * GetAdditionalContentAllowedExtensions read the Description attribute of each member of their
 * file-type enum to build a list of extensions, and the two IsAllowed methods compare a file
 * name's extension against that list, so the enums themselves are the allow-lists. The URL
 * properties are recomputed on each read, AllowLocalIntuneEndpoints reads the registry again on
 * each access, and no member keeps mutable state.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

#endregion

namespace PelbeFen
{
    /// <summary>
    /// Static holder only: it has no instance members, and every nested enum or class is reached
    /// through it, for example Enums.ProductType.
    /// </summary>
    public static class Enums
    {
        #region Constants

        /// <summary>
        /// Public const values are copied into the calling assembly at compile time, so changing
        /// one here takes effect elsewhere only after those callers are rebuilt; the same holds for
        /// every const in this class.
        /// </summary>
        public const int CONFIGMGR_DEFAULT_MAX_RUNTIME = 120;
        public const bool DEFAULT_ALLOWUSERINTERACTION = false;
        public const int DEFAULT_ESTIMATED_RUNTIME = 5;
        /// <summary>
        /// The default constants for LogonRequirement, ProgramVisibility and UpdateMode name the
        /// member numbered 1, not 0, so a field of those types left unassigned holds OnlyLoggedOn,
        /// Maximized or CreateNew rather than these defaults; RestartBehavior's default,
        /// BasedOnExitCode, is 0 and so does match an unassigned field.
        /// </summary>
        public const LogonRequirement DEFAULT_LOGONREQUIREMENT = LogonRequirement.LoggedOnOrOff;
        public const ProgramVisibility DEFAULT_PROGRAMVISIBILITY = ProgramVisibility.Normal;
        public const RestartBehavior DEFAULT_RESTARTBEHAVIOR = RestartBehavior.BasedOnExitCode;
        public const UpdateMode DEFAULT_UPDATEMODE = UpdateMode.Inherited;
        /// <summary>
        /// INTUNE_DEFAULT_RUNTIME (120) sits below the INTUNE_MAX_RUNTIME ceiling (1440); nothing
        /// in this class clamps a value to that ceiling.
        /// </summary>
        public const int INTUNE_DEFAULT_RUNTIME = 120;
        public const int INTUNE_MAX_RUNTIME = 1440;

        /// <summary>
        /// Minimal payload size in bytes to consider product valid
        /// </summary>
        public const int MINIMAL_PAYLOAD_SIZE = 102400;

        public const string KEY_ROTATION_VALUENAME = "LastRotationDate";
        public const string PRIVATE_KEY_VALUENAME = "Data1";
        public const string SALT_VALUENAME = "Data2";
        public const string IV_VALUENAME = "Data3";

        public const string OfficialCN = "RallaTix";
        public const string LOCALIZATION_FOLDER = "Notification Localizations";
        public const string LOCALIZATION_GLOBAL_SETTINGS_FILENAME = "GlobalSettings.xml";

        //WSUS Catalog URLs
        public const string PRODUCTION_LICENSE_URL = "https://api.rallatix.com/";
        public const string STAGING_LICENSE_URL = "https://us-staging-api.velveren.dev/";
        public const string LEGACY_LICENSE_URL = "https://rallatix.com/scupcatalog/apis/";

        //Customer Portal URLs
        public const string PRODUCTION_CUSTOMER_PORTAL_API_URL = "https://api.rallatix.com/";
        public const string STAGING_CUSTOMER_PORTAL_API_URL = "https://us-staging-api.velveren.dev/";

        // ConfigMgr Catalog URLs
        public const string TRIAL_CATALOG_URL = "https://rallatix.com/trial-catalog-download";

        /// <summary>
        /// Concatenates without inserting a separator, so it relies on LicenseBaseUri ending in a
        /// slash, which the production constant does; the result is that base followed directly by
        /// subscriber_download.php.
        /// </summary>
        public static string PaidCatalogUrl => LicenseBaseUri + "subscriber_download.php";
        /// <summary>
        /// Returns PRODUCTION_LICENSE_URL directly; as an expression-bodied property it is
        /// evaluated on each read, though the result cannot differ between reads.
        /// </summary>
        public static string LicenseBaseUri => PRODUCTION_LICENSE_URL;
        /// <summary>
        /// Get-only auto-property set once to false by its initializer; with no setter and no
        /// static constructor in this class it stays false for the life of the process, so
        /// CustomerPortalApiBaseUri resolves to the production portal constant.
        /// </summary>
        public static bool IsUsingStagingLicenseServer { get; } = false;
        public static string CustomerPortalApiBaseUri => IsUsingStagingLicenseServer ? STAGING_CUSTOMER_PORTAL_API_URL : PRODUCTION_CUSTOMER_PORTAL_API_URL;
        /// <summary>
        /// Set by the registry value AllowLocalIntuneEndpoints under REGISTRY_BASE_KEY (any non-empty value), read on each access.
        /// </summary>
        public static bool AllowLocalIntuneEndpoints
        {
            get
            {
                try
                {
                    // OpenSubKey returns null when the key is missing, and the null-conditional
                    // chain then yields null, which IsNullOrEmpty treats as unset; a DWORD value
                    // of 0 still counts as set because its ToString is "0", not empty. The using
                    // block disposes the key and accepts a null key. Registry.LocalMachine opens
                    // the registry view that matches the process bitness, so a 32-bit process
                    // reads the redirected 32-bit view.
                    using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REGISTRY_BASE_KEY))
                        return !string.IsNullOrEmpty(key?.GetValue(nameof(AllowLocalIntuneEndpoints))?.ToString());
                }
                catch (Exception)
                {
                    // Any failure while opening or reading, such as a security exception, is
                    // reported as false, so the property never throws to its caller.
                    return false;
                }
            }
        }

        /// <summary>
        /// Builds a new array on every call from the LocalContentFileType members, in the order
        /// Enum.GetValues returns them, which is ascending numeric order and here matches
        /// declaration order: .exe, .msi, .msp, .zip.
        /// </summary>
        public static string[] GetLocalContentAllowedExtensions()
        {
            Array values = Enum.GetValues(typeof(LocalContentFileType));
            string[] extensions = new string[values.Length];

            for (int i = 0; i < values.Length; i++)
            {
                Enum value = (Enum)values.GetValue(i);
                DescriptionAttribute descriptionAttribute = value.GetAttribute<DescriptionAttribute>();
                // A member without a Description falls back to its bare name, for example "Exe"
                // with no dot; Path.GetExtension returns either an empty string or text starting
                // with a dot, so such an entry could never match in IsAllowedLocalContentFile, and
                // new members need a dotted Description.
                extensions[i] = descriptionAttribute?.Description ?? value.ToString();
            }
            return extensions;
        }

        /// <summary>
        /// Returns true only when the file name's last extension equals one of the allowed
        /// extensions, ignoring case. Worked cases: "setup.EXE" gives ".EXE", which matches ".exe";
        /// "tool.exe.txt" gives ".txt" and fails; "README" or "name." gives an empty extension and
        /// fails. The list is rebuilt through reflection on every call.
        /// </summary>
        public static bool IsAllowedLocalContentFile(string fileName)
        {
            // Null, empty or whitespace-only names are rejected before Path.GetExtension is
            // reached.
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return false;
            }

            string extension = Path.GetExtension(fileName);
            string[] allowedExtensions = GetLocalContentAllowedExtensions();

            foreach (string allowedExtension in allowedExtensions)
            {
                if (string.Equals(extension, allowedExtension, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Same construction as GetLocalContentAllowedExtensions, but over
        /// AdditionalContentFileType, giving 24 dotted extensions that include all four local ones.
        /// </summary>
        public static string[] GetAdditionalContentAllowedExtensions()
        {
            Array values = Enum.GetValues(typeof(AdditionalContentFileType));
            string[] extensions = new string[values.Length];

            for (int i = 0; i < values.Length; i++)
            {
                Enum value = (Enum)values.GetValue(i);
                DescriptionAttribute descriptionAttribute = value.GetAttribute<DescriptionAttribute>();
                extensions[i] = descriptionAttribute?.Description ?? value.ToString();
            }

            return extensions;
        }

        /// <summary>
        /// Mirrors IsAllowedLocalContentFile against the wider additional list, so with the current
        /// members any name accepted there is accepted here too; for example "install.ps1" passes
        /// here but not there.
        /// </summary>
        public static bool IsAllowedAdditionalContentFile(string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return false;
            }

            string extension = Path.GetExtension(fileName);
            string[] allowedExtensions = GetAdditionalContentAllowedExtensions();

            foreach (string allowedExtension in allowedExtensions)
            {
                if (string.Equals(extension, allowedExtension, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Each Description is the literal extension, with its leading dot, that
        /// GetAdditionalContentAllowedExtensions returns; adding a member is enough to allow a new
        /// extension, and removing one disallows it.
        /// </summary>
        public enum AdditionalContentFileType
        {
            [Description(".ps1")] Ps1,
            [Description(".psm1")] Psm1,
            [Description(".psd1")] Psd1,
            [Description(".bat")] Bat,
            [Description(".cmd")] Cmd,
            [Description(".vbs")] Vbs,
            [Description(".exe")] Exe,
            [Description(".msi")] Msi,
            [Description(".msp")] Msp,
            [Description(".zip")] Zip,
            [Description(".xml")] Xml,
            [Description(".json")] Json,
            [Description(".txt")] Txt,
            [Description(".reg")] Reg,
            [Description(".config")] Config,
            [Description(".ini")] Ini,
            [Description(".mst")] Mst,
            [Description(".cab")] Cab,
            [Description(".png")] Png,
            [Description(".jpg")] Jpg,
            [Description(".jpeg")] Jpeg,
            [Description(".bmp")] Bmp,
            [Description(".ico")] Ico,
            [Description(".gif")] Gif
        }

        /// <summary>
        /// Allow-list for local content read by GetLocalContentAllowedExtensions; its four
        /// extensions also appear in AdditionalContentFileType, but the two enums are separate, so
        /// adding an extension to one does not add it to the other.
        /// </summary>
        public enum LocalContentFileType
        {
            [Description(".exe")] Exe,
            [Description(".msi")] Msi,
            [Description(".msp")] Msp,
            [Description(".zip")] Zip
        }

        private const string DOTNET_BASE_KEY = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full";
        /// <summary>
        /// Subkey path relative to HKEY_LOCAL_MACHINE, with no hive prefix, that
        /// AllowLocalIntuneEndpoints opens.
        /// </summary>
        public const string REGISTRY_BASE_KEY = @"SOFTWARE\RallaTix Publishing Service";

        private const int MAX_SETTINGS_FILE_TO_RETAIN = 50;

        public const string CONFIGMGR_APP_FOLDER_NAME = "Applications";

        /// <summary>
        /// Plain http on the same host as the Timestamping entry of RequiredNetworkEndpoints, which
        /// is likewise listed on port 80.
        /// </summary>
        public const string DEFAULT_TIMESTAMP_URL = "http://timestamp.digicert.com";

        /// <summary>
        /// The API base includes the Microsoft Graph beta path segment while the auth value is the
        /// bare host, so the two strings are not interchangeable.
        /// </summary>
        public const string DEFAULT_INTUNE_BASE_URL = "https://graph.microsoft.com/beta";
        public const string DEFAULT_INTUNE_AUTH_URL = "https://graph.microsoft.com";

        /// <summary>
        /// Its host is the same as the plain portal host listed in RequiredNetworkEndpoints.
        /// </summary>
        public const string DEFAULT_CLOUD_URL = "https://portal.rallatix.com";
        public const string DEFAULT_AAD_CLIENTID = "00000000-0000-0000-0000-000000000000";
        public const string VERSION_NUMBER = "1.0";

        public const string TRIAL_MODE_ACTIVATED = "Limited Trial Mode Activated";

        #endregion

        #region Network Connectivity

        /// <summary>
        /// Groups endpoints by purpose; in RequiredNetworkEndpoints, Cloud has six entries,
        /// CertificateRevocation three, and each other category one.
        /// </summary>
        public enum EndpointCategory
        {
            Catalog,
            Content,
            Licensing,
            Cloud,
            CertificateRevocation,
            Timestamping
        }

        /// <summary>
        /// Says when an endpoint applies; RequiredNetworkEndpoints marks six entries Always, six
        /// CloudConnected and one Timestamping.
        /// </summary>
        public enum EndpointRequirement
        {
            Always,
            CloudConnected,
            Timestamping
        }

        /// <summary>
        /// Immutable description of one host to test: all seven values are set once by the
        /// constructor and exposed through get-only properties, with no validation, so a bad
        /// scheme, host or port only surfaces when Uri is read.
        /// </summary>
        public sealed class NetworkEndpoint
        {
            public NetworkEndpoint(string host, int port, string scheme, string reason, EndpointCategory category, bool isCritical, EndpointRequirement requirement)
            {
                Host = host;
                Port = port;
                Scheme = scheme;
                Reason = reason;
                Category = category;
                IsCritical = isCritical;
                Requirement = requirement;
            }

            public string Host { get; }
            public int Port { get; }
            public string Scheme { get; }
            public string Reason { get; }
            public EndpointCategory Category { get; }
            /// <summary>
            /// Only the catalog and licensing entries of RequiredNetworkEndpoints set this to true.
            /// </summary>
            public bool IsCritical { get; }
            public EndpointRequirement Requirement { get; }

            /// <summary>
            /// Builds a new Uri on every read from scheme, host and port; for the https entries on
            /// 443 and the http entries on 80 the port is the scheme default, so it does not appear
            /// in the Uri's string form.
            /// </summary>
            public Uri Uri => new UriBuilder(Scheme, Host, Port).Uri;
        }

        public const string VELVEREN_CATALOG_HOST = "rallatix.com";
        public const string VELVEREN_CONTENT_HOST = "content.rallatix.com";
        public const string VELVEREN_LICENSING_HOST = "api.rallatix.com";
        public const string VELVEREN_PORTAL_HOST = "portal.rallatix.com";
        public const string VELVEREN_PORTAL_US_HOST = "us.portal.rallatix.com";
        public const string VELVEREN_PORTAL_EU_HOST = "eu.portal.rallatix.com";
        public const string VELVEREN_SIGNALR_US_HOST = "signalr-us.rallatix.com";
        public const string VELVEREN_SIGNALR_EU_HOST = "signalr-eu.rallatix.com";
        public const string MICROSOFT_LOGIN_HOST = "login.microsoftonline.com";
        public const string DIGICERT_CRL3_HOST = "crl3.digicert.com";
        public const string DIGICERT_CRL4_HOST = "crl4.digicert.com";
        public const string DIGICERT_OCSP_HOST = "ocsp.digicert.com";
        public const string DIGICERT_TIMESTAMP_HOST = "timestamp.digicert.com";

        /// <summary>
        /// Thirteen fixed entries: the first nine use https on port 443 and the last four use http
        /// on port 80. AsReadOnly wraps the list so callers cannot add, remove or replace entries,
        /// and since each NetworkEndpoint is immutable the table is fixed after type
        /// initialization; the host values it reads are compile-time constants, so field order does
        /// not affect it.
        /// </summary>
        public static readonly IReadOnlyList<NetworkEndpoint> RequiredNetworkEndpoints = new List<NetworkEndpoint>
        {
            new NetworkEndpoint(
                VELVEREN_CATALOG_HOST,
                443,
                "https",
                "Catalog download",
                EndpointCategory.Catalog,
                true,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                VELVEREN_CONTENT_HOST,
                443,
                "https",
                "Icons, scripts and other resources",
                EndpointCategory.Content,
                false,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                VELVEREN_LICENSING_HOST,
                443,
                "https",
                "Licensing validation",
                EndpointCategory.Licensing,
                true,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                VELVEREN_PORTAL_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                VELVEREN_PORTAL_US_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                VELVEREN_PORTAL_EU_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                VELVEREN_SIGNALR_US_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                VELVEREN_SIGNALR_EU_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                MICROSOFT_LOGIN_HOST,
                443,
                "https",
                "RallaTix Cloud services",
                EndpointCategory.Cloud,
                false,
                EndpointRequirement.CloudConnected),
            new NetworkEndpoint(
                DIGICERT_CRL3_HOST,
                80,
                "http",
                "CRL checking",
                EndpointCategory.CertificateRevocation,
                false,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                DIGICERT_CRL4_HOST,
                80,
                "http",
                "CRL checking",
                EndpointCategory.CertificateRevocation,
                false,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                DIGICERT_OCSP_HOST,
                80,
                "http",
                "Certificate revocation (OCSP)",
                EndpointCategory.CertificateRevocation,
                false,
                EndpointRequirement.Always),
            new NetworkEndpoint(
                DIGICERT_TIMESTAMP_HOST,
                80,
                "http",
                "Timestamping",
                EndpointCategory.Timestamping,
                false,
                EndpointRequirement.Timestamping)
        }.AsReadOnly();

        /// <summary>
        /// Four outcomes for a single endpoint check; Reachable is 0 and so is what an unset status
        /// field holds.
        /// </summary>
        public enum EndpointReachabilityStatus
        {
            Reachable,
            Degraded,
            Unreachable,
            Skipped
        }

        #endregion

        #region Enums

        // Value corrosponds to Win32Lob.MinimumSupportedWindowsRelease
        [Flags, JsonConverter(typeof(StringEnumConverter))]
        public enum OSRequirement
        {
            /// <summary>
            /// Flag values: the OS kinds (Servers 1, Workstations 2) and the install contexts
            /// (Machine 4, User 8) share one value, so Workstations with Machine is 6.
            /// StringEnumConverter writes a combined value as a comma-separated list of names, such
            /// as "Servers, Workstations", and 0 as "None".
            /// </summary>
            None = 0,
            Servers = 1,
            Workstations = 2,

            /// <summary>
            /// Machine and User are the install contexts the settings program offers beside the OS
            /// kinds: the app installs for the device, or in the user's context.
            /// </summary>
            Machine = 1 << 2,
            User = 1 << 3
        }

        // Value corrosponds to Win32Lob.ApplicableArchitectures
        [Flags]
        [JsonConverter(typeof(StringEnumConverter))]
        public enum ApplicationRequirementArchitecture
        {
            /// <summary>
            /// Every named member, including Both, owns a separate bit, so Both (4) is not the same
            /// as x86 | x64 (3), and a test for Both does not see a value made by combining x86 and
            /// x64. Bits run up to 256 for X64Arm64X64X86.
            /// </summary>
            None = 0,

            [Description("32bit OS architecture")]
            x86 = 1 << 0,

            [Description("64bit OS architecture")]
            x64 = 1 << 1,

            [Description("Both 32bit and 64bit OS architecture")]
            Both = 1 << 2,

            [Description("Unspecified architecture")]
            Unspecified = 1 << 3,
            
            [Description("ARM64 OS architecture")]
            ARM64 = 1 << 4,

            /// <summary>
            /// The four members from here on carry no Description attribute, unlike the five named
            /// bits before them.
            /// </summary>
            X64CX64 = 1 << 5,

            X64Arm64Ex = 1 << 6,

            X64X86 = 1 << 7,

            X64Arm64X64X86 = 1 << 8
        }

        /// <summary>
        /// Other is 0, the value of an unset field.
        /// </summary>
        public enum CallingProcess
        {
            Other,
            Service,
            User,
        }

        /// <summary>
        /// Numbered by position from 0, so Success is 11 and an unassigned Causes holds
        /// DownloadFailed; inserting a member anywhere but the end renumbers every member after it.
        /// </summary>
        public enum Causes
        {
            DownloadFailed,
            DigestFailed,
            PublicationFailed,
            ExpirationFailed,
            LocalFileMissing,
            CopyScriptRunnerFailed,
            CopyScriptFailed,
            PackageFileCreationFailed,
            PublishInSCCMFailed,
            RevisionNotPossible,
            UpdateCommandLineinSCCMFailed,
            Success,
            LowDiskSpace,
            WsusCodeCertificateNearExpiration,
            WsusCodeCertificateExpired,
            Other,
            WsusDeviceCountExceedsLimit,
            IntuneDeviceCountExceedsLimit,
            SccmDeviceCountExceedsLimit,
            NetworkIssue,
            Paused,
            CodeSigningFailed,
            Delayed,
            ZipValidation,
            CopyAppFailed,
            PackagePathMismatch,
            PayloadSizeUnderMin,
            CloudContentMissing
        }

        /// <summary>
        /// Single-bit flags from 1 to 512, so several failures combine in one value; for example
        /// NotFound | ExpiringSoon is 2 | 8 = 10. HasFlag(None) is true for every value, so None
        /// has to be tested with equality.
        /// </summary>
        [Flags]
        public enum CertificateValidationFailureTypes
        {
            None = 0,
            WsusDisabled = 1 << 0,
            NotFound = 1 << 1,
            Invalid = 1 << 2,
            ExpiringSoon = 1 << 3,
            NotTested = 1 << 4,
            NoCertificates = 1 << 5,
            CertificateAuthorityExpired = 1 << 6,
            CertificateAuthorityUntrusted = 1 << 7,
            N365CodesignFileCertExpired = 1 << 8,
            N365CodesignFileCertInvalid = 1 << 9
        }

        /// <summary>
        /// Each Description holds the symbol text for its operator; EqualTo is 0 and so is the
        /// unset value.
        /// </summary>
        public enum ComparisonOperator
        {
            [Description("=")]
            EqualTo,

            [Description("!=")]
            NotEqualTo,

            [Description(">")]
            GreaterThan,

            [Description(">=")]
            GreaterThanOrEqual,

            [Description("<")]
            LessThan,

            [Description("<=")]
            LessThanOrEqual
        }

        /// <summary>
        /// SMS object type: https://learn.microsoft.com/en-us/mem/configmgr/develop/reference/core/servers/configure/sms_objecttypes-server-wmi-enumeration-values
        /// </summary>
        public enum ConfigMgrObjectType
        {
            /// <summary>
            /// Explicit, sparse numbers from 2 to 31 with no 0, so an unassigned field holds an
            /// unnamed value, and casting an unlisted number such as 3 yields an unnamed value
            /// rather than an error.
            /// </summary>
            SMS_Package = 2,
            SMS_OperatingSystemInstallPackage = 14,
            SMS_ImagePackage = 18,
            SMS_BootImagePackage = 19,
            SMS_DeviceSettingPackage = 21,
            SMS_DriverPackage = 23,
            SMS_SoftwareUpdatesPackage = 24,
            SMS_Application = 31
        }

        public enum ContentSource
        {
            Local,
            Online
        }

        /// <summary>
        /// None is 0, the unset value; members are numbered by position, so adding one anywhere but
        /// the end shifts the numbers of those after it.
        /// </summary>
        public enum CustomerType
        {
            None,
            Customer,
            Demo,
            Donation,
            NFR,
            Trial,
            PersonalLab,
            LabTrial,
            CurrentCustomerTrial
        }

        public enum CvePatchSource
        {
            None,
            Wsus,
            Catalog
        }

        /// <summary>
        /// CvePatchSource.None and CvePatchStatus.Available are each 0, so an unset status reads as
        /// Available.
        /// </summary>
        public enum CvePatchStatus
        {
            Available,
            Published,
            Superseded,
            Unavailable
        }

        /// <summary>
        /// This is not a [Flags] enum: members run 0 to 23 by position, so they cannot be combined
        /// with |; AllowCustomProducts | AllowIntuneADR is 1 | 2 = 3, which is AllowIntuneFilters,
        /// and AllowAdvancedInsights is 0, so OR-ing it adds nothing. A set of features needs a
        /// collection of these values.
        /// </summary>
        public enum FeatureFlags
        {
            AllowAdvancedInsights,
            AllowCustomProducts,
            AllowIntuneADR,
            AllowIntuneFilters,
            AllowIntuneMultitenancy,
            AllowIntunePublishing,
            AllowLimitedTelemetry,
            AllowMigration,
            AllowMultipleConfigurations,
            AllowPatchInsights,
            AllowPausePublishing,
            AllowSccmPublishing,
            AllowWebhookScoping,
            AllowWsusPublishing,
            AllowFastWsusPublishing,
            AllowPreviewFeatures,
            AllowPreviewFeaturesLicenseAndRegistry,
            AllowPreviewFeaturesRegistry,
            AllowArmSupport,
            AllowConfigMgrDuplicateCleanup,
            AllowCloudConnection,
            AllowWinGetCatalog,
            AllowTenantManager,
            MultiSchedule
        }

        /// <summary>
        /// One level per value, numbered by position from None at 0 to IntuneMultitenancy at 40, so
        /// Expired is 32 and Unknown 33; an unset field reads as None, not Unknown.
        /// </summary>
        public enum FeatureLevel
        {
            None,
            Basic,
            Enterprise,
            Enterprise_Plus,
            Enterprise_Premium,
            Intune,
            Trial,
            MSP,
            MSP_Plus,
            SaaS,
            SupporterPlusMSPP,
            SupporterPlusPMENT,
            SupporterPlusMSPPPSaaS,
            SupporterPlusPMENTPSaaS,
            SupporterPlusMSPPTrial,
            SupporterPlusPMENP,
            SupporterPlusPMSB,
            TrialCatalog,
            Unlicensed,
            LowLevel,
            Flex,
            EnterprisePlusDowngraded,
            EnterpriseDowngraded,
            WorkingTogether,
            Professional,
            Premium,
            Evaluation,
            CloudConnected,
            SelfHosted,
            Partner,
            NfrNfu,
            Advanced,
            Expired,
            Unknown,
            PublishingNone,
            PublishingProfessional,
            PublishingEnterprise,
            AutoUpdate,
            WebhookScoping,
            IntunePublishing,
            IntuneMultitenancy
        }

        /// <summary>
        /// Nested inside Enums, so it does not clash with
        /// System.Security.Cryptography.HashAlgorithm as long as callers qualify it as
        /// Enums.HashAlgorithm.
        /// </summary>
        public enum HashAlgorithm
        {
            [Description("SHA256")]
            SHA256,

            [Description("SHA1")]
            SHA1,

            [Description("SCUP Digest (SHA1-Base64)")]
            SCUPDigest
        }

        public enum InstallableItemType
        {
            EXE,
            MSI,
            MSP
        }

        /// <summary>
        /// AvailableAssignment is 0, so an unset intent reads as available rather than required.
        /// </summary>
        public enum IntuneAssignmentIntentType
        {
            AvailableAssignment,
            RequiredAssignment,
            UninstallAssignment
        }

        public enum IntuneAssignmentSource
        {
            Dynamic,
            Static,
            CustomerCreated
        }

        public enum IntuneObjectType
        {
            Application,
            Update,
            CustomApplication,
            CustomUpdate
        }

        /// <summary>
        /// Base failures are single bits from 1 to 1024, and the last three members are unions of
        /// them: InvalidOrExpired is 1 | 2 = 3, Expired_Or_Suspended is 2 | 128 = 130 and IsTrial
        /// is 1 | 2 | 128 = 131. HasFlag with a union needs every bit of it, so
        /// HasFlag(InvalidOrExpired) is false for Expired alone; testing (value &amp;
        /// InvalidOrExpired) != 0 matches either bit.
        /// </summary>
        [Flags]
        public enum LicenseValidationFailureTypes
        {
            None = 0,
            Invalid_ID = 1 << 0,             // License is not valid
            Expired = 1 << 1,                // Product has expired

            /// <summary>
            /// Client GUID not found
            /// </summary>
            Not_Subscribed = 1 << 2,
            License_Server_Unreachable = 1 << 3,

            /// <summary>
            /// Customer URL not found at the license server. Did you mistype your Customer URL?
            /// </summary>
            NoUrl = 1 << 4,
            Unknown = 1 << 5,

            /// <summary>
            /// The subscription is arriving at renewal and it hasn't been renewed
            /// </summary>
            At_Risk = 1 << 6,

            /// <summary>
            /// The subscription is has been suspended
            /// </summary>
            Suspended = 1 << 7,

            LicensedForUnregisteredDevice = 1 << 8,
            NoCAD = 1 << 9,

            /// <summary>
            /// The settings program's own state for an active licence that expires within 30 days
            /// </summary>
            DaysRemaining = 1 << 10,

            /// <summary>
            /// InvalidOrExpired = Invalid_ID | Expired
            /// </summary>
            InvalidOrExpired = Invalid_ID | Expired,

            /// <summary>
            /// Expired_Or_Suspended = Expired | Suspended
            /// </summary>
            Expired_Or_Suspended = Expired | Suspended,

            /// <summary>
            /// IsTrial = Invalid_ID | Expired | Suspended
            /// </summary>
            IsTrial = Invalid_ID | Expired | Suspended
        }

        /// <summary>
        /// The first three members carry the Description text shown for a logon choice;
        /// AppDependent, numbered 3, has none.
        /// </summary>
        public enum LogonRequirement
        {
            [Description("Only when a user is logged on")]
            OnlyLoggedOn,

            [Description("Whether or not a user is logged on")]
            LoggedOnOrOff,

            [Description("Only when no user is logged on")]
            NoUserLoggedOn,

            AppDependent
        }

        public enum MainFormTab
        {
            WsusUpdates,
            ConfigMgrApplications,
            IntuneUpdates,
            IntuneApplications,
            Cloud
        }

        /// <summary>
        /// Explicit numbers with 2 absent, so a cast from an integer depends on these exact values
        /// staying fixed.
        /// </summary>
        public enum MessageDialogButton
        {
            OK = 0,
            OKCancel = 1,
            YesNoCancel = 3,
            YesNo = 4
        }

        /// <summary>
        /// Button2 and Button3 are 256 and 512, not 1 and 2, so a default button's number cannot be
        /// computed by adding its position to Button1.
        /// </summary>
        public enum MessageDialogDefaultButton
        {
            Button1 = 0,
            Button2 = 256,
            Button3 = 512
        }

        /// <summary>
        /// Explicit numbers 0, 1, 2, 6 and 7; values 3 to 5 have no member, so casting them yields
        /// unnamed values.
        /// </summary>
        public enum MessageDialogResult
        {
            None = 0,
            OK = 1,
            Cancel = 2,
            Yes = 6,
            No = 7
        }

        /// <summary>
        /// MSTeamsWorkflow is 0 and so is the unset value; the Descriptions are the display names.
        /// </summary>
        public enum MessagingSystem
        {
            [Description("Microsoft Teams Workflow")]
            MSTeamsWorkflow,

            [Description("Microsoft Teams (Legacy Webhook)")]
            MSTeams,

            [Description("Slack")]
            Slack
        }

        /// <summary>
        /// Explicit values 0 to 3 with Unknown as 0, so an unset architecture reads as Unknown;
        /// unlike ApplicationRequirementArchitecture these are plain numbers, not bits, and cannot
        /// be combined.
        /// </summary>
        public enum MsiArchitecture
        {
            Unknown = 0,
            x86 = 1,
            x64 = 2,
            ARM64 = 3
        }

        /// <summary>
        /// All is 0 and the unset value; Error's Description presents it as covering both errors
        /// and warnings.
        /// </summary>
        public enum NotificationCategory { All, [Description("Error & Warning")] Error, Success }

        /// <summary>
        /// The first member is 0, so an unset source reads as it rather than Customer or WinGet.
        /// </summary>
        public enum PackageSource
        {
            VELVEREN,
            Customer,
            WinGet
        }

        public enum PackageUpdateOptions
        {
            UpdateAndDistribute,
            UpdateOnly,
            CreateNewOne
        }

        /// <summary>
        /// Eight script slots numbered 0 to 7 by position: the install pair comes first, then the
        /// uninstall pair, then the Recommended and Required pairs.
        /// </summary>
        public enum PrePostScriptType
        {
            PreCommand,
            PostCommand,
            PreCommandUninstall,
            PostCommandUninstall,
            RecommendedPreCommand,
            RecommendedPostCommand,
            RequiredPreCommand,
            RequiredPostCommand
        }

        /// <summary>
        /// Unknown is 8, not 0, so an unassigned ProductType holds WsusUpdate; inserting a member
        /// before the end renumbers those after it, such as ConfigMgrWinGetApp at 9.
        /// </summary>
        public enum ProductType
        {
            WsusUpdate,
            WsusCustomUpdate,
            ConfigMgrApp,
            ConfigMgrCustomApp,
            IntuneApp,
            IntuneUpdate,
            IntuneCustomApp,
            IntuneCustomUpdate,
            Unknown,
            ConfigMgrWinGetApp,
            IntuneWinGetApp,
            IntuneWinGetUpdate,
            SdpApplication,
            Winget
        }

        /// <summary>
        /// Each Description repeats its member name; DEFAULT_PROGRAMVISIBILITY is Normal, numbered
        /// 1.
        /// </summary>
        public enum ProgramVisibility
        {
            [Description("Maximized")]
            Maximized,

            [Description("Normal")]
            Normal,

            [Description("Minimized")]
            Minimized,

            [Description("Hidden")]
            Hidden
        }

        /// <summary>
        /// NoProxy is 0 and the unset value; the two explicit modes differ only in whether
        /// credentials are used.
        /// </summary>
        public enum ProxyMethods
        {
            NoProxy,
            ExpliciteProxyWithoutAuth,
            ExpliciteProxyWithAuth
        }

        /// <summary>
        /// Success is 0, so an unset result reads as success.
        /// </summary>
        public enum PublishingResult
        {
            Success,
            Failed,
            Warning,
        }

        /// <summary>
        /// CurrentUser is 0, so an unset hive reads as CurrentUser rather than LocalMachine.
        /// </summary>
        public enum RegistryBaseKey
        {
            CurrentUser,

            LocalMachine,

            ClassesRoot,

            /// <summary>
            /// This hive only works when the account is logged in.
            /// This hive points to the user hive of the user logged on to the console if you are using elevated credential.
            /// </summary>
            Users,

            CurrentConfig
        }

        /// <summary>
        /// Preview is 0, so an unset release type reads as Preview, not Production.
        /// </summary>
        public enum ReleaseType
        {
            Preview,
            Production,
            InternalPreview,
            PrivatePreview
        }

        // Need to keep in the correct order for UI
        // Value corrosponds to PM_CI_Scripts.scriptName
        public enum RestartBehavior
        {
            /// <summary>
            /// BasedOnExitCode is 0, which equals DEFAULT_RESTARTBEHAVIOR, so an unset field
            /// already holds the default; reordering would break that as well as the display order.
            /// </summary>
            [Description("Determine behavior based on return codes")]
            BasedOnExitCode,

            [Description("No specific action")]
            NoAction,

            [Description("The software install program might force a device restart")]
            ProgramReboot,

            [Description("Configuration Manager client will force a mandatory device restart")]
            ForceReboot,
        }

        /// <summary>
        /// Values 0 to 4 are explicit, so reordering members keeps each stored number mapped to the
        /// same range; the TypeConverter attribute names a converter closed over this same enum
        /// type.
        /// </summary>
        [TypeConverter(typeof(EnumDescriptionConverter<ResumeRanges>))]
        public enum ResumeRanges
        {
            [Description("Disabled")]
            Disabled = 0,
            [Description("Two Weeks")]
            TwoWeeks = 1,
            [Description("One Month")]
            OneMonth = 2,
            [Description("Two Months")]
            TwoMonths = 3,
            [Description("Custom")]
            Custom = 4
        }

        /// <summary>
        /// Explicit codes: Success 0, SuccessWithRebootNeeded 3010, ERROR_INSTALL_USEREXIT 1602 and
        /// AbortOnRunningProcess 1618, with AbortOnScriptFail written in hex, which evaluates to
        /// 32768.
        /// </summary>
        public enum ReturnCode
        {
            Success = 0,
            SuccessWithRebootNeeded = 3010,
            AbortOnScriptFail = unchecked((int)0x00008000),
            ERROR_INSTALL_USEREXIT = 1602,
            AbortOnRunningProcess = 1618
        }

        /// <summary>
        /// Three members take their numbers from ReturnCode, so Success is 0, Retry is 1618 and
        /// SoftReboot is 3010, and casting between the two enums keeps those meanings; changing a
        /// ReturnCode value changes the matching member here. HardReboot (1641) and Failed (3011)
        /// have no ReturnCode counterpart.
        /// </summary>
        public enum ReturnCodeType
        {
            [Description("Success")]
            Success = (int)ReturnCode.Success,

            [Description("Retry")]
            Retry = (int)ReturnCode.AbortOnRunningProcess,

            [Description("Hard Reboot")]
            HardReboot = 1641,

            [Description("Soft Reboot")]
            SoftReboot = (int)ReturnCode.SuccessWithRebootNeeded,

            [Description("Failed")]
            Failed = 3011
        }

        /// <summary>
        /// StringEnumConverter writes the lower-case names as they stand, "system" or "user", so
        /// renaming a member changes the JSON text and stops JSON written with the old name from
        /// reading back.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum RunAsAccountType
        {
            system,
            user
        }

        // https://docs.microsoft.com/en-us/configmgr/sdk/reference/wuaucom/sms_wsussyncmanager-server-wmi-class
        public enum SUPLastSyncState
        {
            /// <summary>
            /// Codes 6700 to 6711 with 6708 absent, so 6708 or any other unlisted code casts to an
            /// unnamed member, and Enum.IsDefined reports false for it.
            /// </summary>
            WSUSSyncManagerError = 6700,
            WSUSSynchronizationStarted = 6701,
            WSUSSynchronizationDone = 6702,
            WSUSSynchronizationFailed = 6703,
            WSUSSynchronizationInProgressPhaseSynchronizingWSUSServer = 6704,
            WSUSSynchronizationInProgressPhaseSynchronizingSMSDatabase = 6705,
            WSUSSynchronizationInProgressPhaseSynchronizingInternetFacingWSUSServer = 6706,
            ContentofWSUSServerIsOutOfSyncWithUpstreamServer = 6707,
            SMSLegacyUpdateSynchronizationStarted = 6709,
            SMSLegacyUpdateSynchronizationDone = 6710,
            SMSLegacyUpdateSynchronizationFailed = 6711
        }

        public enum ScanSccmAuthMethod
        {
            CurrentUser,
            SqlUser
        }

        public enum ScanTabTarget
        {
            ConfigMgr,
            Wsus,
            IntuneApps,
            IntuneUpdates
        }

        /// <summary>
        /// Delayed is 0, so an unset policy reads as Delayed rather than Immediately.
        /// </summary>
        public enum SelfUpgradePolicy
        {
            Delayed,
            Immediately
        }

        public enum SmsCategoryTypeName
        {
            UpdateClassification,
            Company,
            ProductFamily,
            Product
        }

        public enum SmsComponentState
        {
            /// <summary>
            /// Numbers 0, 1, 2, 6 and 7 are explicit, and 3 to 5 have no member; FailedToQuery
            /// takes 0, so an unset state reads as a failed query.
            /// </summary>
            FailedToQuery = 0,
            Starting = 1,
            Running = 2,
            Stopping = 6,
            Stopped = 7,
        }

        public enum SmsComponentType
        {
            /// <summary>
            /// Only 1 and 2 are defined, so the unset value 0 is not a named member.
            /// </summary>
            Service = 1,
            Thread = 2
        }

        /// <summary>
        /// Anonymous is 0, so an unset method reads as anonymous.
        /// </summary>
        public enum SmtpAuthenticationMethod
        {
            Anonymous,
            UserCredentials,
            System,
            OAuth2
        }

        /// <summary>
        /// Custom is 0 and the unset value; each Description is the provider's display name.
        /// </summary>
        public enum SmtpProviders
        {
            [Description("Custom SMTP Provider")]
            Custom,
            [Description("Gmail")]
            Gmail,
            [Description("Outlook")]
            Outlook,
            [Description("Yahoo")]
            Yahoo,
            [Description("Exchange Online")]
            ExchangeOnline
        }

        /// <summary>
        /// Eight filter kinds numbered 0 to 7 by position; each Description is its display label.
        /// </summary>
        public enum IntuneADRFilterType
        {
            [Description("Severity")]
            Severity,

            [Description("Title")]
            Title,

            [Description("Update Classification")]
            UpdateClassification,

            [Description("Has CVE")]
            HasCVE,

            [Description("Catalog Types")]
            CatalogTypes,

            [Description("Products")]
            Products,

            [Description("Excluded Products")]
            ExcludedProducts,

            [Description("Locales")]
            Locales
        }

        public enum SupportedProductTarget
        {
            WSUS,
            SCCM,
            IntuneApps,
            IntuneUpdates
        }

        /// <summary>
        /// StringEnumConverter writes member names, so schedules appear in JSON as text such as
        /// "DayOfTheNthWeek"; renaming a member breaks reading JSON with the old name, while
        /// reordering does not. Never is 0.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum SyncScheduleType
        {
            Never,
            Hourly,
            Daily,
            Weekly,
            DayOfTheNthWeek,
            Monthly,
            LastWeekDayOfTheMonth,
            LastDayOfTheMonth
        }

        /// <summary>
        /// Categories that TaskKind members are tagged with; no TaskKind member uses Other, and
        /// TaskKind.Other is tagged Alert.
        /// </summary>
        public enum TaskCategory
        {
            [Description("Alert")]
            Alert,

            [Description("WSUS Update")]
            WsusUpdate,

            [Description("ConfigMgr Application")]
            ConfigMgrApp,

            [Description("Intune Application")]
            IntuneApp,

            [Description("Intune Update")]
            IntuneUpdate,

            [Description("Other")]
            Other
        }

        /// <summary>
        /// Each member carries exactly one NotificationTag naming its TaskCategory; eight members
        /// are tagged Alert, from DiskSpaceChecking through EnvironmentWarning, and each
        /// UniquePublishing member takes the category of its target.
        /// </summary>
        public enum TaskKind
        {
            [NotificationTag(TaskCategory.IntuneApp)]
            AutoEnrolledIntuneApplication,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            AutoEnrolledIntuneUpdate,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            AutoEnrolledConfigMgrApplication,

            [NotificationTag(TaskCategory.WsusUpdate)]
            AutoEnrolledUpdate,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdateExpiration,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdateRevision,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdateFullPublicationWithLocalContent,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdateFullPublicationWithOnlineContent,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdateMetaPublication,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UpdatePaused,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageCreationWithLocalContent,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageCreationWithOnlineContent,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageDelayed,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageRevision,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageUpdateWithLocalContent,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackageUpdateWithOnlineContent,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            PackagePaused,

            [NotificationTag(TaskCategory.IntuneApp)]
            IntuneAppCreationWithOnlineContent,

            [NotificationTag(TaskCategory.IntuneApp)]
            IntuneAppCreationWithLocalContent,

            [NotificationTag(TaskCategory.IntuneApp)]
            IntuneAppUpdateWithOnlineContent,

            [NotificationTag(TaskCategory.IntuneApp)]
            IntuneAppUpdateWithLocalContent,

            [NotificationTag(TaskCategory.IntuneApp)]
            IntuneAppPaused,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            IntuneUpdateCreationWithOnlineContent,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            IntuneUpdateCreationWithLocalContent,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            IntuneUpdateUpdateWithOnlineContent,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            IntuneUpdateUpdateWithLocalContent,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            IntuneUpdatePaused,

            [NotificationTag(TaskCategory.Alert)]
            DiskSpaceChecking,

            [NotificationTag(TaskCategory.Alert)]
            WsusCertificateChecking,

            [NotificationTag(TaskCategory.Alert)]
            LicenseVerification,

            [NotificationTag(TaskCategory.Alert)]
            ConflictingSourcePath,

            [NotificationTag(TaskCategory.Alert)]
            IntuneAuthenicationMethodNearExpiration,

            [NotificationTag(TaskCategory.Alert)]
            IntuneAuthenicationMethodExpired,

            [NotificationTag(TaskCategory.Alert)]
            Other,

            [NotificationTag(TaskCategory.Alert)]
            EnvironmentWarning,

            [NotificationTag(TaskCategory.WsusUpdate)]
            UniquePublishing_Wsus,

            [NotificationTag(TaskCategory.ConfigMgrApp)]
            UniquePublishing_ConfigMgr,

            [NotificationTag(TaskCategory.IntuneApp)]
            UniquePublishing_IntuneApp,

            [NotificationTag(TaskCategory.IntuneUpdate)]
            UniquePublishing_IntuneUpdate
        }

        public enum UpdateMode
        {
            CreateNew,
            Inherited,
            Update
        }

        /// <summary>
        /// Unknown is 0, so an unset database type reads as Unknown.
        /// </summary>
        public enum WsusDatabaseType
        {
            Unknown,
            SQL,
            WID,
        }

        public enum WsusPackageUpdateClassification
        {
            /// <summary>
            /// Explicit values 1 to 10 with no 0, so an unset classification is an unnamed value
            /// rather than Unknown.
            /// </summary>
            Updates = 1,
            CriticalUpdates = 2,
            SecurityUpdates = 3,
            FeaturePacks = 4,
            UpdateRollups = 5,
            ServicePacks = 6,
            Tools = 7,
            Hotfixes = 8,
            Drivers = 9,
            Unknown = 10 //for custom updates
        }

        /// <summary>
        /// Published is 0, so an unset state reads as Published.
        /// </summary>
        public enum WsusPublicationState
        {
            Published,
            Expired,
            Unknown
        }

        /// <summary>
        /// Numbers rise as the named severity falls: Critical is 1 and Low is 4, so a numerically
        /// smaller rating is more severe, while None takes 0.
        /// </summary>
        public enum WsusSecurityRating
        {
            None = 0,
            Critical = 1,
            Important = 2,
            Moderate = 3,
            Low = 4
        }

        /// <summary>
        /// Show is 0, so an unset level reads as Show.
        /// </summary>
        public enum WsusUpdateVisibilityLevel
        {
            Show,
            Hide
        }

        // https://msdn.microsoft.com/en-us/library/microsoft.updateservices.administration.updateinstallationstate(v=vs.100).aspx?cs-save-lang=1&cs-lang=csharp#code-snippet-2
        public enum WsusUpdateState
        {
            /// <summary>
            /// Values 1 to 9 with no 0, so an unset state is an unnamed value, not Unknown (9).
            /// </summary>
            LicenseAgreementNotReady = 1,
            InstallationImpossible = 2,
            NotNeeded = 3,
            NotReady = 4,
            Ready = 5,
            Canceled = 6,
            Failed = 7,
            LicenseAgreementFailed = 8,
            Unknown = 9
        }

        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppDetectionOperator
        {
            /// <summary>
            /// StringEnumConverter writes the lower-case names, such as "greaterThanOrEqual", so
            /// the numbers, with gaps at 3, 6 and 7, matter only when casting; this enum and
            /// Win32LobAppRuleOperator have the same names and numbers, so converting by either
            /// name or number maps each member to its twin.
            /// </summary>
            notConfigured = 0,   //Indicates there is no comparison type for the detection.  Not currently used for building the detection rule
            equal = 1,           // Equality comparison 
            notEqual = 2,        // Inequality comparison 
            greaterThan = 4,     // Greater-than comparison 
            greaterThanOrEqual = 5, // Greater-than or equal-to comparison 
            lessThan = 8,        // Less-than comparison 
            lessThanOrEqual = 9    // Less-than or equal-to comparison 
        }

        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppFileSystemDetectionType
        {
            /// <summary>
            /// Numbered 0 to 6 by position; with StringEnumConverter the JSON carries the names, so
            /// reordering does not show there but renaming does.
            /// </summary>
            notConfigured, //Indicates there is no detection type for the file system detection. Not currently used for building the detection rule
            exists,         // Matches if the file or folder exists.
            modifiedDate,   // Matches if the file or folder is modified before the date time set in the property detectionValue. The detectionValue and operator properties are not used for this type.
            createdDate,    // Matches if the file or folder is created before the date time set in the property detectionValue. The detectionValue and operator properties are not used for this type.
            version,        // Matches if the file version read from the file or folder is compared based on the operator set in the property operator.
            sizeInMB,       // Matches if the size of the file or folder read is compared based on the operator set in the property operator.
            doesNotExist    //  Matches if the file or folder does not exist.
        }

        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppPowerShellScriptDetectionType
        {
            notConfigured,  // Indicates there is no data type for the PowerShell script detection.  Not currently used for building the detection rule
            @string,   // MatchString
            dateTime,  // MatchDateTime
            integer,   // MatchInteger
            @float,    // MatchFloat
            version,   // MatchVersion
            boolean   // MatchBoolean            
        }

        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppRegistryDetectionType
        {
            notConfigured, // Does not exist or is not targeted.
            exists,        //  Matches if the registry key or value exists (be set to any value). The detectionValue and operator properties are not used for this rule type.
            doesNotExist, //  Matches if the registry key or value does not exist or not set. The detectionValue and operator properties are not used for this rule type.
            @string,  //  Matches if the registry value is a string as set by the detectionValue. Typically used with the operator property.
            integer, //  Matches if the registry value is an integer as set by the detectionValue. Typically used with the operator property.
            version //  Matches if the registry key read is a version format string as set by the detectionValue. Typically used with the operator property.
        }
        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppRuleOperator
        {
            notConfigured = 0, //Indicates there is no comparison type for the dependency.  Not currently used for building the detection rule
            equal = 1,           // Equality comparison 
            notEqual = 2,        // Inequality comparison 
            greaterThan = 4,     // Greater-than comparison 
            greaterThanOrEqual = 5, // Greater-than or equal-to comparison 
            lessThan = 8,        // Less-than comparison 
            lessThanOrEqual = 9    // Less-than or equal-to comparison 
        }
        #endregion

        #region Operation Locks
        public enum OperationLockKind
        {
            /// <summary>
            /// ScheduledSync is 0 and so is the unset value.
            /// </summary>
            ScheduledSync,
            ManualSync,
            ContentRelocation,
            DuplicateResolution
        }

        public enum OperationLockStatus
        {
            /// <summary>
            /// Acquired is 0, so a status left unassigned reads as a granted lock rather than
            /// DeniedBusy.
            /// </summary>
            Acquired,
            DeniedBusy
        }
        #endregion

        #region Send Logs
        public enum LogTextReportType
        {
            /// <summary>
            /// Numbered 0 to 5 by position, with Header last; WsusUpdate is the unset value.
            /// </summary>
            WsusUpdate,
            ConfigMgrApp,
            IntuneApp,
            IntuneUpdate,
            LicenseWarning,
            Header
        }

        #endregion
    }
}
