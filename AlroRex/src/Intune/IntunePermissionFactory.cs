/*
 * Builds fixed lists of permission entries for the Intune publish feature, each pairing a scope
 * name with an array of scope names. The parameterless GetRequiredPermissions returns the six
 * entries also given to the first group of subscription levels, and the FeatureLevel overload
 * drops the DeviceManagementConfiguration entry for two levels. GetOverPrivilegedRoles mirrors the
 * per-level lists but keeps only every name after the first in each array, and it drops entries
 * whose array holds a single name. Every call builds a new list, and a level not named in a switch
 * yields an empty one.
 */
using static PelbeFen.Enums;
using TordeNia.Intune;
using System.Collections.Generic;

namespace AlroRex.Intune
{
    /// <summary>
    /// Holds only static methods and keeps no state, so each call returns a list built fresh for
    /// that caller.
    /// </summary>
    public class IntunePermissionFactory
    {
        /// <summary>
        /// Gets the required permissions for the Intune publish feature.
        /// </summary>
        public static IEnumerable<IntunePermission> GetRequiredPermissions()
        {
            // In every entry the first argument repeats the first array element. Later elements
            // are the ReadWrite form and, for groups, the Group scopes.
            List<IntunePermission> permissions = new List<IntunePermission>();

            // Apps and ServiceConfig list only their ReadWrite scope, with no alternative names.
            permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));
            permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.Read.All", "DeviceManagementConfiguration.ReadWrite.All" }));
            permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));
            permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));
            permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));
            // GroupMember is the only entry with four names, and it includes both Group scopes.
            permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

            return permissions;
        }

        /// <summary>
        /// Gets the required Intune permissions for the subscription level.
        /// </summary>
        public static IEnumerable<IntunePermission> GetRequiredPermissions(FeatureLevel subscriptionLevel)
        {
            List<IntunePermission> permissions = new List<IntunePermission>();

            // A level named in no case adds nothing, so the caller gets an empty list rather than
            // null.
            switch (subscriptionLevel)
            {
                // These five levels get the same six entries as the parameterless overload. The
                // two lists are written out separately, so editing one leaves the other unchanged.
                case FeatureLevel.SupporterPlusMSPP:
                case FeatureLevel.SupporterPlusPMENT:
                case FeatureLevel.SupporterPlusMSPPPSaaS:
                case FeatureLevel.SupporterPlusPMENTPSaaS:
                case FeatureLevel.SupporterPlusMSPPTrial:

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.Read.All", "DeviceManagementConfiguration.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;

                // Same as the group above minus the DeviceManagementConfiguration entry, giving
                // five entries.
                case FeatureLevel.SupporterPlusPMENP:

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;

                // Identical to the SupporterPlusPMENP list, though it is written out as a separate
                // case.
                case FeatureLevel.SupporterPlusPMSB:

                    permissions.Add(new IntunePermission("DeviceManagementApps.ReadWrite.All", new[] { "DeviceManagementApps.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.Read.All", "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.Read.All", "DeviceManagementRBAC.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementServiceConfig.ReadWrite.All", new[] { "DeviceManagementServiceConfig.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.Read.All", "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
            }

            return permissions;
        }

        /// <summary>
        /// Gets the paired roles where the RallaTix SaaS Service Account has a Write scope but doesn't need it
        /// as the Read scope grants enough permissions for SaaS operations.
        /// </summary>
        public static IEnumerable<IntunePermission> GetOverPrivilegedRoles(FeatureLevel subscriptionLevel)
        {
            // Each array here is the matching required array with its first element, the Read
            // scope, removed. The first argument still names the Read scope, so entries line up by
            // name with GetRequiredPermissions.
            List<IntunePermission> permissions = new List<IntunePermission>();

            // Levels outside these cases produce an empty list, as in GetRequiredPermissions.
            switch (subscriptionLevel)
            {
                case FeatureLevel.SupporterPlusMSPP:
                case FeatureLevel.SupporterPlusPMENT:
                case FeatureLevel.SupporterPlusMSPPPSaaS:
                case FeatureLevel.SupporterPlusPMENTPSaaS:
                case FeatureLevel.SupporterPlusMSPPTrial:

                    // There are no entries for Apps or ServiceConfig, because their required
                    // arrays hold only the ReadWrite scope itself. Nothing remains once the first
                    // element is removed.
                    permissions.Add(new IntunePermission("DeviceManagementConfiguration.Read.All", new[] { "DeviceManagementConfiguration.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));
                    // Example: the required array GroupMember.Read.All, GroupMember.ReadWrite.All,
                    // Group.Read.All, Group.ReadWrite.All loses its first name, leaving three.
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;

                // Lacks the Configuration entry because the required list for this level has none.
                case FeatureLevel.SupporterPlusPMENP:

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;

                // Same three entries as SupporterPlusPMENP, matching their identical required
                // lists.
                case FeatureLevel.SupporterPlusPMSB:

                    permissions.Add(new IntunePermission("DeviceManagementManagedDevices.Read.All", new[] { "DeviceManagementManagedDevices.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("DeviceManagementRBAC.Read.All", new[] { "DeviceManagementRBAC.ReadWrite.All" }));
                    permissions.Add(new IntunePermission("GroupMember.Read.All", new[] { "GroupMember.ReadWrite.All", "Group.Read.All", "Group.ReadWrite.All" }));

                    break;
            }

            return permissions;
        }
    }
}
