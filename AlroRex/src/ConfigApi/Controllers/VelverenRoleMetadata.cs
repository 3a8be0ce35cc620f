using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Metadata and role-expansion logic for the VELVEREN authorization hierarchy.
    ///
    /// Holding a role implies holding every role it grants, transitively. LocalAdmin and
    /// VelverenAdministrator confer every VELVEREN role.
    /// </summary>
    public static class VelverenRoleMetadata
    {
        /// <summary>
        /// Used only by GetGroupName for LocalAdmin, which has no backing group of its own.
        /// </summary>
        public const string LocalAdminGroupName = "Administrators";

        /// <summary>
        /// Every VELVEREN role, in declaration order.
        /// </summary>
        public static IReadOnlyList<VelverenRole> AllRoles { get; } =
            Enum.GetValues(typeof(VelverenRole)).Cast<VelverenRole>().ToList();

        /// <summary>
        /// Every role backed by a managed local group, i.e. <see cref="AllRoles"/> minus
        /// LocalAdmin and any role without a backing group.
        /// </summary>
        public static IReadOnlyList<VelverenRole> ManagedGroupRoles { get; } =
            AllRoles.Where(r => r != VelverenRole.LocalAdmin
                             && !string.IsNullOrEmpty(GetBackingGroup(r))).ToList();

        #region Direct grants and expansion

        // Common high-level read bundle shared by every host read role.
        private static readonly VelverenRole[] _commonReadBundle =
        {
            VelverenRole.CertificateRead, VelverenRole.CoreSettingsRead, VelverenRole.LicenseRead,
            VelverenRole.SupportedProductsRead, VelverenRole.PackageRead, VelverenRole.StagedContentRead,
            VelverenRole.AdditionalContentRead, VelverenRole.JobsRead, VelverenRole.FeatureRead,
            VelverenRole.ProductSelectionsRead,
        };

        // Holding VelverenReader implies holding every read-class role.
        private static readonly VelverenRole[] _allReadRoles =
        {
            VelverenRole.ConfigMgrRead, VelverenRole.WsusRead, VelverenRole.IntuneRead,
            VelverenRole.StagedContentRead, VelverenRole.AdditionalContentRead, VelverenRole.CertificateRead,
            VelverenRole.CloudConnectionRead, VelverenRole.CoreSettingsRead, VelverenRole.LicenseRead,
            VelverenRole.ProductSelectionsRead, VelverenRole.SupportedProductsRead, VelverenRole.PackageRead,
            VelverenRole.JobsRead, VelverenRole.FeatureRead, VelverenRole.ServiceActionRead,
        };

        /// <summary>
        /// The roles that confer every VELVEREN role.
        /// </summary>
        private static readonly VelverenRole[] _grantAllRoles = { VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator };

        /// <summary>
        /// Direct capability grants: holding <c>key</c> confers every role in <c>value</c>.
        ///
        /// The host <c>*Read</c> roles each confer the common read bundle. Each write role confers
        /// its matching read role; the host write roles also confer core-settings write and
        /// certificate write. ServiceAction confers ServiceActionWrite.
        /// </summary>
        private static readonly IReadOnlyDictionary<VelverenRole, VelverenRole[]> _directGrants = BuildDirectGrants();


        /// <summary>
        /// Reads _commonReadBundle and _allReadRoles, so the _directGrants initializer must stay
        /// below both arrays; otherwise those fields are still null when this runs.
        /// </summary>
        private static Dictionary<VelverenRole, VelverenRole[]> BuildDirectGrants()
        {
            var grants = new Dictionary<VelverenRole, VelverenRole[]>();
            // The listed read roles carry their own grants, so VelverenReader also picks up the
            // common bundle through the closure.
            grants[VelverenRole.VelverenReader] = _allReadRoles;
            grants[VelverenRole.ConfigMgrRead] = _commonReadBundle;
            grants[VelverenRole.WsusRead] = _commonReadBundle;
            grants[VelverenRole.IntuneRead] = _commonReadBundle;
            grants[VelverenRole.ServiceActionRead] = _commonReadBundle;

            // Gives the write chain its feature read: CoreSettingsWrite confers CoreSettingsRead,
            // which confers FeatureRead.
            grants[VelverenRole.CoreSettingsRead] = new[] { VelverenRole.FeatureRead };

            grants[VelverenRole.ConfigMgrWrite] = new[] { VelverenRole.ConfigMgrRead, VelverenRole.CoreSettingsWrite, VelverenRole.CertificateWrite };
            grants[VelverenRole.WsusWrite] = new[] { VelverenRole.WsusRead, VelverenRole.CoreSettingsWrite, VelverenRole.CertificateWrite };
            grants[VelverenRole.IntuneWrite] = new[] { VelverenRole.IntuneRead, VelverenRole.CoreSettingsWrite, VelverenRole.CertificateWrite };

            grants[VelverenRole.StagedContentReadWrite] = new[] { VelverenRole.StagedContentRead };
            grants[VelverenRole.AdditionalContentReadWrite] = new[] { VelverenRole.AdditionalContentRead };
            grants[VelverenRole.CertificateWrite] = new[] { VelverenRole.CertificateRead };
            grants[VelverenRole.CloudConnectionWrite] = new[] { VelverenRole.CloudConnectionRead };
            grants[VelverenRole.CoreSettingsWrite] = new[] { VelverenRole.CoreSettingsRead };
            grants[VelverenRole.ServiceActionWrite] = new[] { VelverenRole.ServiceActionRead };
            // A three-step chain. For example, {ServiceAction} expands to ServiceActionWrite, then
            // ServiceActionRead, then the ten-role common read bundle.
            grants[VelverenRole.ServiceAction] = new[] { VelverenRole.ServiceActionWrite };
            return grants;
        }

        #endregion


        /// <summary>
        /// Expands a caller's directly-held role set to the full inherited set it confers.
        ///
        /// LocalAdmin or a VelverenAdministrator holder resolves to every VELVEREN role; everyone else
        /// resolves to the transitive closure of their direct roles.
        /// </summary>
        public static ISet<VelverenRole> ExpandRoles(IEnumerable<VelverenRole> heldRoles)
        {
            // A null input is treated as no roles, and duplicate held roles collapse here. The
            // returned set always includes the held roles themselves.
            var expanded = new HashSet<VelverenRole>(heldRoles ?? Enumerable.Empty<VelverenRole>());
            // Only directly held roles are checked here. Roles reached through grants are checked
            // inside the loop.
            if (expanded.Overlaps(_grantAllRoles))
                return new HashSet<VelverenRole>(AllRoles);

            // A stack, so the walk is depth-first. The closure comes out the same in any visiting
            // order.
            var queue = new Stack<VelverenRole>(expanded);
            while (queue.Count > 0)
            {
                var held = queue.Pop();
                // Any grant that reaches a grant-all role still resolves to every role.
                if (held == VelverenRole.LocalAdmin || held == VelverenRole.VelverenAdministrator)
                    return new HashSet<VelverenRole>(AllRoles);
                if (!_directGrants.TryGetValue(held, out var granted)) continue;

                foreach (var role in granted)
                {
                    // Add returns false for a role already seen, so each role is pushed at most
                    // once and grant cycles terminate.
                    if (expanded.Add(role))
                        queue.Push(role);
                }
            }

            return expanded;
        }


        /// <summary>
        /// Legacy AD-group names the service still honours, mapped to the role each confers.
        /// Consumers that need to honour legacy names call <see cref="ResolveLegacyAliasRoles"/>.
        /// </summary>
        public static IReadOnlyDictionary<string, VelverenRole> LegacyAliasGroups { get; } =
            new Dictionary<string, VelverenRole>
            {
                ["RallaTix-Certificate-Write"] = VelverenRole.CertificateWrite,
            };

        /// <summary>
        /// Roles conferred by the legacy AD groups the caller is a member of.
        /// </summary>
        public static IEnumerable<VelverenRole> ResolveLegacyAliasRoles(Func<string, bool> isMemberOfGroup)
        {
            // A null membership test yields no roles. The delegate runs only when the result is
            // enumerated, not at call time.
            if (isMemberOfGroup == null) yield break;

            foreach (var alias in LegacyAliasGroups)
            {
                if (isMemberOfGroup(alias.Key))
                    yield return alias.Value;
            }
        }

        #region Reflection-derived metadata

        /// <summary>
        /// Display name for this role, taken from its <c>[VelverenRoleInfo]</c> FriendlyName,
        /// or the enum name when none is set.
        /// </summary>
        public static string GetFriendlyName(this VelverenRole role) =>
            GetInfo(role)?.FriendlyName ?? role.ToString();

        /// <summary>
        /// Human-readable description of this role, taken from its <c>[VelverenRoleInfo]</c>.
        /// </summary>
        public static string GetRoleDescription(this VelverenRole role) =>
            GetInfo(role)?.Description ?? string.Empty;

        /// <summary>
        /// Local Windows group name for this role.
        /// </summary>
        public static string GetGroupName(this VelverenRole role)
        {
            // Roles with no [Description] get an empty string rather than null.
            return role == VelverenRole.LocalAdmin
                ? LocalAdminGroupName
                : GetBackingGroup(role) ?? string.Empty;
        }

        private static string GetBackingGroup(VelverenRole role)
        {
            // An undefined numeric value has no matching field, so it yields null, as does a field
            // without [Description].
            var field = typeof(VelverenRole).GetField(role.ToString());
            if (field == null) return null;

            return field
                .GetCustomAttribute<DescriptionAttribute>()
                ?.Description;
        }

        private static VelverenRoleInfoAttribute GetInfo(VelverenRole role)
        {
            // Null when the value is undefined or has no [VelverenRoleInfo]. The callers then fall
            // back to the enum name or an empty string.
            var field = typeof(VelverenRole).GetField(role.ToString());
            return field?.GetCustomAttribute<VelverenRoleInfoAttribute>();
        }

        #endregion
    }
}
