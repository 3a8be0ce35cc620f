using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Central catalog of the <see cref="VelverenRole"/> model: which roles exist
    /// (<see cref="AllRoles"/>), how the management UI presents them, and the role
    /// hierarchy used at authorization time.
    /// </summary>
    public static class VelverenRoleMetadata
    {
        /// <summary>
        /// The local Administrators group: the <see cref="VelverenRole.LocalAdmin"/> role's group.
        /// </summary>
        public const string LocalAdminGroupName = "Administrators";

        /// <summary>
        /// Roles whose holders are granted every defined role.
        /// </summary>
        private static readonly VelverenRole[] _grantAllRoles =
        {
            VelverenRole.LocalAdmin,
            VelverenRole.VelverenAdministrator
        };

        /// <summary>
        /// Read roles granted together by each area's read role.
        /// </summary>
        private static readonly VelverenRole[] _commonReadBundle =
        {
            VelverenRole.CertificateRead,
            VelverenRole.CoreSettingsRead,
            VelverenRole.LicenseRead,
            VelverenRole.SupportedProductsRead,
            VelverenRole.PackageRead,
            VelverenRole.StagedContentRead,
            VelverenRole.AdditionalContentRead,
            VelverenRole.JobsRead,
            VelverenRole.FeatureRead,
            VelverenRole.ProductSelectionsRead
        };

        /// <summary>
        /// Every read role that VelverenReader is granted. Unlike _commonReadBundle it also carries
        /// the area read roles (ConfigMgr, Wsus, Intune, CloudConnection, ServiceAction).
        /// </summary>
        private static readonly VelverenRole[] _allReadRoles =
        {
            VelverenRole.ConfigMgrRead,
            VelverenRole.WsusRead,
            VelverenRole.IntuneRead,
            VelverenRole.StagedContentRead,
            VelverenRole.AdditionalContentRead,
            VelverenRole.CertificateRead,
            VelverenRole.CloudConnectionRead,
            VelverenRole.CoreSettingsRead,
            VelverenRole.LicenseRead,
            VelverenRole.ProductSelectionsRead,
            VelverenRole.SupportedProductsRead,
            VelverenRole.PackageRead,
            VelverenRole.JobsRead,
            VelverenRole.FeatureRead,
            VelverenRole.ServiceActionRead
        };

        /// <summary>
        /// Direct grants within the role hierarchy: each role maps to the roles a
        /// holder is automatically authorized for. Transitive implications
        /// (e.g. CoreSettingsWrite -> CoreSettingsRead -> FeatureRead)
        /// resolve through <see cref="ExpandRoles"/>'s worklist.
        /// </summary>
        private static readonly IReadOnlyDictionary<VelverenRole, VelverenRole[]> _directGrants =
            BuildDirectGrants();

        /// <summary>
        /// Builds the direct grants only. A role with no entry implies nothing beyond itself, and
        /// chains such as ServiceAction -&gt; ServiceActionWrite -&gt; ServiceActionRead -&gt;
        /// _commonReadBundle are left to the ExpandRoles walk.
        /// </summary>
        private static Dictionary<VelverenRole, VelverenRole[]> BuildDirectGrants()
        {
            // Keyed by the granting role. Assigning a key twice would silently keep the later
            // value, so each role must appear only once.
            Dictionary<VelverenRole, VelverenRole[]> g = new Dictionary<VelverenRole, VelverenRole[]>();
            // VelverenReader is granted every read role.
            g[VelverenRole.VelverenReader] = _allReadRoles;
            // The area read roles share one array instance. Changing that array changes what all
            // four areas grant.
            g[VelverenRole.ConfigMgrRead] = _commonReadBundle;
            g[VelverenRole.WsusRead] = _commonReadBundle;
            g[VelverenRole.IntuneRead] = _commonReadBundle;
            g[VelverenRole.ServiceActionRead] = _commonReadBundle;
            g[VelverenRole.CoreSettingsRead] = new[] { VelverenRole.FeatureRead };
            // Each area write role implies CoreSettingsWrite as well as its own read role.
            // ConfigMgrWrite therefore ends up with CoreSettingsRead and FeatureRead too.
            g[VelverenRole.ConfigMgrWrite] = new[] { VelverenRole.ConfigMgrRead, VelverenRole.CoreSettingsWrite };
            g[VelverenRole.WsusWrite] = new[] { VelverenRole.WsusRead, VelverenRole.CoreSettingsWrite };
            g[VelverenRole.IntuneWrite] = new[] { VelverenRole.IntuneRead, VelverenRole.CoreSettingsWrite };
            g[VelverenRole.StagedContentReadWrite] = new[] { VelverenRole.StagedContentRead };
            g[VelverenRole.AdditionalContentReadWrite] = new[] { VelverenRole.AdditionalContentRead };
            g[VelverenRole.CertificateWrite] = new[] { VelverenRole.CertificateRead };
            g[VelverenRole.CloudConnectionWrite] = new[] { VelverenRole.CloudConnectionRead };
            g[VelverenRole.CoreSettingsWrite] = new[] { VelverenRole.CoreSettingsRead };
            g[VelverenRole.ServiceActionWrite] = new[] { VelverenRole.ServiceActionRead };
            // ServiceAction reaches ServiceActionRead only through ServiceActionWrite, so it
            // relies on the transitive walk.
            g[VelverenRole.ServiceAction] = new[] { VelverenRole.ServiceActionWrite };
            return g;
        }

        /// <summary>Every defined role, in declaration order.</summary>
        public static IReadOnlyList<VelverenRole> AllRoles { get; } =
            ((VelverenRole[])Enum.GetValues(typeof(VelverenRole))).ToList();

        /// <summary>
        /// The roles the management UI shows as assignable options: every defined role with a
        /// backing group, except the <see cref="VelverenRole.LocalAdmin"/> built-in.
        /// </summary>
        public static IReadOnlyList<VelverenRole> ManagedGroupRoles { get; } =
            AllRoles.Where(r =>
                r != VelverenRole.LocalAdmin
                && !string.IsNullOrEmpty(GetBackingGroup(r)))
            .ToList();

        /// <summary>
        /// Expands <paramref name="heldRoles"/> with every role implied by the role
        /// hierarchy: each held role brings in its <see cref="_directGrants"/> target, and
        /// transitively, each of those brings in what <i>it</i> implies. Returns an empty
        /// set for an empty input.
        /// </summary>
        public static ISet<VelverenRole> ExpandRoles(IEnumerable<VelverenRole> heldRoles)
        {
            // A null input is treated as empty and yields an empty set rather than throwing. The
            // held roles are always kept in the result.
            HashSet<VelverenRole> expanded = new HashSet<VelverenRole>(heldRoles ?? Enumerable.Empty<VelverenRole>());
            // LocalAdmin/VelverenAdministrator bypass the hierarchy walk and get every role.
            if (expanded.Overlaps(_grantAllRoles))
            {
                // Returns a fresh set each time, so callers can modify the result without
                // affecting AllRoles.
                return new HashSet<VelverenRole>(AllRoles);
            }
            // The worklist is seeded with every held role. A role is pushed only when it is first
            // added to expanded, so cycles in the grants still terminate.
            Stack<VelverenRole> worklist = new Stack<VelverenRole>(expanded);
            while (worklist.Count > 0)
            {
                VelverenRole current = worklist.Pop();
                // LocalAdmin and VelverenAdministrator: full grant.
                if (current == VelverenRole.LocalAdmin || current == VelverenRole.VelverenAdministrator)
                {
                    // If a full-grant role is ever reached through the grants, this check returns
                    // every role here too. None of the current grants lead to one.
                    return new HashSet<VelverenRole>(AllRoles);
                }
                // TryGetValue is needed because roles with no grants, including leaf read roles,
                // have no entry.
                if (_directGrants.TryGetValue(current, out VelverenRole[] implied))
                {
                    foreach (VelverenRole role in implied)
                    {
                        // Add returns false when the role is already present, so the
                        // worklist only re-expands a given role once even if
                        // several held roles converge on the same grant.
                        if (expanded.Add(role))
                        {
                            worklist.Push(role);
                        }
                    }
                }
            }
            return expanded;
        }

        /// <summary>Human-readable display name for a role (falls back to the enum name).</summary>
        public static string GetFriendlyName(this VelverenRole role)
        {
            // Falls back to the enum name when the field has no VelverenRoleInfoAttribute or the
            // value is undefined.
            return GetInfo(role)?.FriendlyName ?? role.ToString();
        }

        /// <summary>Longer help text shown alongside a role in the management UI.</summary>
        public static string GetRoleDescription(this VelverenRole role)
        {
            // Returns an empty string, not null, when the role has no info attribute.
            return GetInfo(role)?.Description ?? string.Empty;
        }

        /// <summary>
        /// Name of the local group backing this role. <see cref="VelverenRole.LocalAdmin"/> is
        /// special and maps to <see cref="LocalAdminGroupName"/>: the fixed built-in name.
        /// </summary>
        public static string GetGroupName(this VelverenRole role)
        {
            // LocalAdmin takes the fixed name even though it may have no DescriptionAttribute.
            // Other roles with no backing group return an empty string.
            return role == VelverenRole.LocalAdmin
                    ? LocalAdminGroupName
                    : GetBackingGroup(role) ?? string.Empty;
        }

        /// <summary>
        /// The backing group name is read from the enum field's DescriptionAttribute. Null means no
        /// group, and such a role is left out of ManagedGroupRoles.
        /// </summary>
        private static string GetBackingGroup(VelverenRole role)
        {
            // GetField on ToString() returns null for a value that has no named field, such as an
            // undefined cast. The null-conditional below then yields null.
            FieldInfo field = typeof(VelverenRole).GetField(role.ToString());
            return field?.GetCustomAttribute<DescriptionAttribute>()?.Description;
        }

        /// <summary>
        /// Uses the same reflection lookup as GetBackingGroup, but reads VelverenRoleInfoAttribute
        /// instead.
        /// </summary>
        private static VelverenRoleInfoAttribute GetInfo(VelverenRole role)
        {
            FieldInfo field = typeof(VelverenRole).GetField(role.ToString());
            return field?.GetCustomAttribute<VelverenRoleInfoAttribute>();
        }
    }
}
