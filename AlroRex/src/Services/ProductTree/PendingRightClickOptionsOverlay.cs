using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// In-memory edits not yet committed to Core settings. Overrides
    /// <see cref="TordeNia.Product.RightClickOptions"/> when a key is present.
    /// </summary>
    public readonly struct OverlayKey : IEquatable<OverlayKey>
    {
        /// <summary>Surface the option set applies to.</summary>
        public ProductType ProductType { get; }
        /// <summary>Tenant scope for IntuneApp options; null for non-tenant types.</summary>
        public Guid? TenantId { get; }
        /// <summary>
        /// Per-item identity within the product type / tenant:
        /// product entry key (WSUS/ConfigMgr), tenant key (IntuneApp),
        /// or global constant (IntuneUpdate).
        /// </summary>
        public string ScopeKey { get; }

        /// <summary>Constructs a key; <paramref name="scopeKey"/> is required (no default scope for pending options).</summary>
        public OverlayKey(ProductType productType, Guid? tenantId, string scopeKey)
        {
            ProductType = productType;
            TenantId = tenantId;
            // A null scope throws here, so TryGet with a null scopeKey throws instead of returning
            // false.
            ScopeKey = scopeKey ?? throw new ArgumentNullException(nameof(scopeKey));
        }

        /// <summary>Ordinal scope comparison keeps the composite key stable regardless of current UI culture.</summary>
        public bool Equals(OverlayKey other) =>
            ProductType == other.ProductType &&
            TenantId == other.TenantId &&
            string.Equals(ScopeKey, other.ScopeKey, StringComparison.Ordinal);

        public override bool Equals(object obj) =>
            obj is OverlayKey other && Equals(other);

        public override int GetHashCode()
        {
            unchecked
            {
                // Nullable<Guid> without a value hashes to 0, so "global" keys differ only by type
                // and scope. The hash keeps the same fields as Equals and uses ordinal scope
                // hashing.
                var hash = (int)ProductType * 397;
                hash ^= TenantId.GetHashCode();
                hash ^= StringComparer.Ordinal.GetHashCode(ScopeKey);
                return hash;
            }
        }

        /// <summary>
        /// Example: "IntuneApp/global/abc" when TenantId is null.
        /// </summary>
        public override string ToString() =>
            $"{ProductType}/{TenantId?.ToString() ?? "global"}/{ScopeKey}";
    }

    /// <summary>
    /// Holds pending right-click option edits until committed or discarded.
    /// <para>
    /// RCOs are packaging-level artifacts keyed by (<see cref="OverlayKey"/>) and stored on the
    /// package-tree
    /// entries. The UI applies pending values in questionnaire summaries; Core settings persistence
    /// runs only through the editor policy commit path.
    /// </para>
    /// </summary>
    public sealed class PendingRightClickOptionsOverlay
    {
        /// <summary>
        /// The dictionary uses OverlayKey's IEquatable, so scope keys are matched ordinally and
        /// case-sensitively. PendingEntries exposes this live dictionary: calling Set or Clear
        /// while enumerating it makes the enumerator throw InvalidOperationException.
        /// </summary>
        private readonly Dictionary<OverlayKey, RightClickOptions> _pending = new();

        /// <summary>True when at least one uncommitted option edit is held.</summary>
        public bool HasPendingEdits => _pending.Count > 0;

        /// <summary>Stores an uncommitted options set for the surface/tenant/item key.</summary>
        public void Set(ProductType productType, Guid? tenantId, string scopeKey, RightClickOptions options)
        {
            if (scopeKey == null)
                throw new ArgumentNullException(nameof(scopeKey));
            if (options == null)
                throw new ArgumentNullException(nameof(options));

            // Last write wins for a key. The instance itself is stored, so later changes to that
            // object show through TryGet.
            _pending[new OverlayKey(productType, tenantId, scopeKey)] = options;
        }

        /// <summary>Returns the pending options for the key, or false when nothing is pending there.</summary>
        public bool TryGet(ProductType productType, Guid? tenantId, string scopeKey,
            out RightClickOptions options) =>
            _pending.TryGetValue(new OverlayKey(productType, tenantId, scopeKey), out options);

        /// <summary>Drops all pending edits (e.g. when the user cancels or after a successful commit).</summary>
        public void Clear() => _pending.Clear();

        /// <summary>Read-only view of the pending edits, for the commit path to fold into Core settings.</summary>
        public IReadOnlyDictionary<OverlayKey, RightClickOptions> PendingEntries => _pending;
    }
}
