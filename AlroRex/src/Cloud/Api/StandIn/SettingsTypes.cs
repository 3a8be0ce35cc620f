// Plain stand-in for the generated client of the vendor's cloud API (Settings), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Settings
{
    public enum AgentChannel
    {
    }

    public enum ApplicableArchitecture
    {
    }

    public enum AssignedToAll
    {
    }

    public class AssignmentBaseDto
    {
    }

    public enum AssignmentGroupType
    {
    }

    public enum BinarySource
    {
    }

    public class BlockingProcessManagementPolicyDto
    {
    }

    public enum BuiltInUpdate
    {
    }

    public enum CatalogFeedType
    {
    }

    public class CategoryDto
    {
    }

    public class ConnectionLicenseInfo
    {
    }

    public enum ConnectionType
    {
    }

    public class CustomScriptDto
    {
    }

    public enum CustomerLicense
    {
    }

    public enum CustomerType
    {
    }

    public enum DeferPolicy
    {
    }

    public enum DeferPolicyDefaultAction
    {
    }

    public enum DeploymentActionType
    {
    }

    public class DeploymentAssignmentsDto
    {
    }

    public enum DeploymentResult
    {
    }

    public class DeploymentRingDto
    {
    }

    public enum DeploymentStatusType
    {
    }

    public enum DeviceAndAppManagementAssignmentFilterType
    {
    }

    public class DeviceCountPerOs
    {
    }

    public class EspProfileDto
    {
    }

    public class GetDeploymenRingNewAssignmentModelDto
    {
    }

    public class GetLicenseDto
    {
    }

    public enum InstallationBehavior
    {
    }

    public enum InstallationIntent
    {
    }

    public enum InstallerType
    {
    }

    public class IntuneDeploymentDtoBase
    {
    }

    public enum OSType
    {
    }

    public enum PsadtContentVersion
    {
    }

    public enum RequirementArchitecture
    {
    }

    public class ReturnCode
    {
    }

    public class RingAvailableVersionsDto
    {
    }

    public class RoleScopeTagDto
    {
    }

    public class VelverenScriptConfigDto
    {
    }

    public class VendorResponseDto
    {
    }

    public enum Win32LobAppNotification
    {
    }

    public class AddProductSelectionDto
    {
        public System.Guid ProductId { get; set; }
    }
}
