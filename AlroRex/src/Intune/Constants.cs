/*
 * Holds Intune query constants: the kinds of request filter, the two sort directions, and the
 * permission name strings.
 */
using System.ComponentModel;

namespace AlroRex.Intune
{
    public enum FilterType
    {
        isOf,
        GroupType,
        OrderBy,
        Filter,
        Top,
        Select,
        Multicriteria,
        Search
    }

    public enum OrderDirection
    {
        /// <summary>
        /// The Description text holds the short sort keyword, so code reading the attribute gets
        /// asc or desc rather than the member name.
        /// </summary>
        [Description("asc")]
        Ascending,
        [Description("desc")]
        Descending
    }

    /// <summary>
    /// Each value is the constant's name with underscores read as dots, e.g. Group_Read_All is
    /// Group.Read.All; being const, they can appear in attribute arguments and switch cases.
    /// </summary>
    public static class IntunePermissionRole
    {
        public const string DeviceManagementApps_ReadWrite_All = "DeviceManagementApps.ReadWrite.All";
        public const string DeviceManagementConfiguration_Read_All = "DeviceManagementConfiguration.Read.All";
        public const string DeviceManagementConfiguration_ReadWrite_All = "DeviceManagementConfiguration.ReadWrite.All";
        public const string DeviceManagementManagedDevices_Read_All = "DeviceManagementManagedDevices.Read.All";
        public const string DeviceManagementManagedDevices_ReadWrite_All = "DeviceManagementManagedDevices.ReadWrite.All";
        public const string DeviceManagementRBAC_Read_All = "DeviceManagementRBAC.Read.All";
        public const string DeviceManagementRBAC_ReadWrite_All = "DeviceManagementRBAC.ReadWrite.All";
        public const string DeviceManagementServiceConfig_ReadWrite_All = "DeviceManagementServiceConfig.ReadWrite.All";
        public const string GroupMember_Read_All = "GroupMember.Read.All";
        public const string GroupMember_ReadWrite_All = "GroupMember.ReadWrite.All";
        public const string Group_Read_All = "Group.Read.All";
        public const string Group_ReadWrite_All = "Group.ReadWrite.All";
    }
}
