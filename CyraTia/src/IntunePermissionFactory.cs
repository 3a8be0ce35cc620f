/*
 * Builds lists of Microsoft Graph application permissions as IntunePermission objects, each
 * pairing a permission name with an array of names. The parameterless GetRequiredPermissions
 * returns one fixed list. Its overload and GetOverPrivilegedRoles choose entries by feature level
 * through a switch. In the required lists, each array holds the permission itself plus its
 * ReadWrite or Group counterparts. In the over-privileged lists, the same names carry only those
 * counterparts and leave out the exact permission.
 */
using PelbeFen;
using TordeNia.Intune;
using System.Collections.Generic;

namespace CyraTia
{
    public class IntunePermissionFactory
    {
        /// <summary>
        /// Returns six entries, with the same names and arrays in the same order as the Standard,
        /// Premium, Enterprise and Pilot branch of the overload below, whatever the caller's
        /// feature level.
        /// </summary>
        public static IEnumerable<IntunePermission> GetRequiredPermissions()
        {
            var permissions = new List<IntunePermission>();

            // Intune Managed Application Read/Write

            permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));

            // Intune Device Configuration Read

            permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.Read.All", "DeviceManagementConfiguration.ReadWrite.All" }));

            // Intune Managed Devices Read

            permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));

            // Intune MD Admin Operations Read

            permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));

            // Intune Service Configuration Read/Write

            permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));

            // Azure Active Directory Group Devices Read

            permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

            // Entries come back in the order of the Add calls above; nothing sorts or deduplicates
            // them, and a new list is built on each call.
            return permissions;
        }

        // https://docs.microsoft.com/en-us/graph/permissions-reference#microsoft-graph-permission-names
        public static IEnumerable<IntunePermission> GetRequiredPermissions(Enums.FeatureLevel subscriptionLevel)
        {
            // The list starts empty, so a feature level matched by no case label below comes back
            // as an empty sequence rather than an error.
            var permissions = new List<IntunePermission>();

            // The levels map to two shapes. Four levels get six entries, while Professional and
            // Business get five: the same set without DeviceManagementConfiguration.Read.All.
            switch (subscriptionLevel)
            {
                // The four stacked labels share one block, so Standard, Premium, Enterprise and
                // Pilot always receive identical lists.
                case Enums.FeatureLevel.Standard:
                case Enums.FeatureLevel.Premium:
                case Enums.FeatureLevel.Enterprise:
                case Enums.FeatureLevel.Pilot:
                {
                    // Intune Managed Application Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));

                    // Intune Device Configuration Read

                    permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.Read.All", "DeviceManagementConfiguration.ReadWrite.All" }));

                    // Intune Managed Devices Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));

                    // Intune Service Configuration Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read

                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    // Each of the three blocks ends in its own break, since C# does not let a
                    // non-empty case fall into the next one.
                    break;
                }

                // Professional gets the block above minus the device configuration entry, five
                // entries in all.
                case Enums.FeatureLevel.Professional:
                {
                    // Intune Managed Application Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));

                    // Intune Managed Devices Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));

                    // Intune Service Configuration Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read

                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
                }
                // Business lists exactly the same five entries as Professional in the same order,
                // so keeping the two tiers alike means editing both blocks.
                case Enums.FeatureLevel.Business:
                {
                    // Intune Managed Application Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));

                    // Intune Managed Devices Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));

                    // Intune Service Configuration Read/Write

                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read

                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
                }
            }

            // Returns the list built by whichever case matched, or the empty list when none did.
            return permissions;
        }

        /// <summary>
        /// Returns, per feature level, entries whose arrays hold only the ReadWrite or Group
        /// alternatives, without the permission's own name. DeviceManagementApps.ReadWrite.All and
        /// DeviceManagementServiceConfig.ReadWrite.All accept only their own name in the required
        /// lists, so they have no entry here.
        /// </summary>
        public static IEnumerable<IntunePermission> GetOverPrivilegedRoles(Enums.FeatureLevel subscriptionLevel)
        {
            // As in the required-permissions overload, an unmatched feature level leaves this list
            // empty.
            var permissions = new List<IntunePermission>();

            // Four levels get four entries, and Professional and Business get three, following
            // which tiers include device configuration in their required lists.
            switch (subscriptionLevel)
            {
                case Enums.FeatureLevel.Standard:
                case Enums.FeatureLevel.Premium:
                case Enums.FeatureLevel.Enterprise:
                case Enums.FeatureLevel.Pilot:
                {
                    // Intune Device Configuration Read

                    permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.ReadWrite.All" }));

                    // Intune Managed Devices Read

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));
                    // The two heading comments above cover both this line and the one before it:
                    // managed devices first, RBAC second.
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read

                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));
                    break;
                }

                // Professional has no device configuration entry here, matching its required list,
                // which lacks that permission.
                case Enums.FeatureLevel.Professional:
                {
                    // Intune Managed Devices Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
                }
                // Business repeats the Professional entries exactly.
                case Enums.FeatureLevel.Business:
                {
                    // Intune Managed Devices Read

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));

                    // Intune MD Admin Operations Read

                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));

                    // Azure Active Directory Group Devices Read
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
                }
            }

            // Entries keep the order of the Add calls above; nothing sorts or deduplicates them.
            return permissions;
        }
    }
}
