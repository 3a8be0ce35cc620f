/*
 * Records, for one configuration scope and optional tenant, the current deployment identifiers for
 * each packaging target together with history lists, keyed by an id built from the scope and
 * tenant.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using static PelbeFen.Enums;

namespace TordeNia
{
    /// <summary>
    /// Tracks deployment/package identifiers per configuration scope and tenant.
    /// </summary>
    public class ProductConfigurationTrackingEntry
    {
        /// <summary>
        /// Fills the tenant segment of the entry id when there is no tenant, so tenant-less ids
        /// still have two pipe-separated segments.
        /// </summary>
        private const string NoTenantSentinel = "-";

        public string EntryId { get; set; }
        public Guid ScopeId { get; set; }
        public Guid ProductId { get; set; }
        public ProductType ProductType { get; set; }
        public PackageSource PackageSource { get; set; }
        public Guid? TenantId { get; set; }
        public string ScopeName { get; set; }
        public Guid? WsusUpdateId { get; set; }
        /// <summary>
        /// History lists start empty rather than null, so callers can append without a null check.
        /// </summary>
        public List<Guid> WsusUpdateIdHistory { get; set; } = new List<Guid>();
        public string ConfigMgrModelName { get; set; }
        public List<string> ConfigMgrModelNameHistory { get; set; } = new List<string>();
        public string IntuneWin32AppId { get; set; }
        public List<string> IntuneWin32AppIdHistory { get; set; } = new List<string>();
        public string IntuneUpdateWin32AppId { get; set; }
        public List<string> IntuneUpdateWin32AppIdHistory { get; set; } = new List<string>();
        public DateTime LastUpdatedUtc { get; set; }

        /// <summary>
        /// Joins the scope GUID and the tenant GUID, each written as 32 hex digits without hyphens,
        /// with a pipe; with a null tenant the result is the 32 scope digits followed by "|-".
        /// </summary>
        public static string BuildEntryId(Guid scopeId, Guid? tenantId)
        {
            var tenantSegment = tenantId.HasValue
                ? tenantId.Value.ToString("N", CultureInfo.InvariantCulture)
                : NoTenantSentinel;

            return string.Concat(scopeId.ToString("N", CultureInfo.InvariantCulture), "|", tenantSegment);
        }
    }
}
