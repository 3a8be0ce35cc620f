// Plain stand-in for the generated client of the vendor's cloud API (AppCat), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.AppCat
{
    public class AdditionalBrowserHeaderDto
    {
    }

    public enum ApplicableArchitecture
    {
    }

    public enum ApplicationAction
    {
    }

    public class Approval
    {
    }

    public enum Architecture
    {
    }

    public enum BinaryCapability
    {
    }

    public enum BuiltInUpdate
    {
    }

    public enum CatalogFeedType
    {
        _5 = 5,
    }

    public enum CustomAppAccessType
    {
    }

    public class CustomRequirementsDto
    {
    }

    public class CustomScriptDto
    {
    }

    public class CustomerShortInfoDto
    {
    }

    public class DeploymentStatusDto
    {
    }

    public class DetectionRules
    {
    }

    public class DetectionRulesDto
    {
    }

    public class DraftPublicProductUpdateDto
    {
    }

    public class FileRuleInfo
    {
    }

    public enum InstallationBehavior
    {
    }

    public enum InstallerType
    {
    }

    public class MacOSProperties
    {
    }

    public enum OSType
    {
    }

    public class OriginalProperties
    {
    }

    public enum OsVariant
    {
    }

    public class ProductAutomationDto
    {
    }

    public class ProductBasicDataDto
    {
    }

    public class ProductCVEDto
    {
    }

    public enum PsadtContentVersion
    {
    }

    public enum PublicAppDraftStatus
    {
    }

    public enum PublicationState
    {
    }

    public class RecommendedDependency
    {
    }

    public class RegistryDetectionEntry
    {
    }

    public class RegistryRuleInfo
    {
    }

    public enum RequirementArchitecture
    {
    }

    public class ReturnCode
    {
    }

    public class ReturnCodeDto
    {
    }

    public enum Scope
    {
    }

    public class ScriptDto
    {
    }

    public class ScriptRuleInfo
    {
    }

    public enum SelfUpdaterAction
    {
    }

    public enum Severity
    {
    }

    public enum SqlSearchTarget
    {
    }

    public enum UpdateClassification
    {
    }

    public enum UpdateState
    {
    }

    public enum WinGetInstallerType
    {
    }

    public enum WindowsOSVersion
    {
    }

    public class Sdp
    {
        public string SdpXml { get; set; }
    }

    public class ExternalSdp
    {
        public string SdpXml { get; set; }
    }

    public class ExternalSupportedProductsDto
    {
        public string SupportedProductXml { get; set; }
    }

    public class AdditionalBrowserHeaderEntity
    {
    }

    /// <summary>The catalog client's own error type; it is the cloud API's ApiException, so callers that catch that one catch this too.</summary>
    public class ApiException(string message, int statusCode, string response, System.Exception innerException = null)
        : AlroRex.OpenAPIs.Exceptions.ApiException(message, statusCode, response, innerException)
    {
    }
}
