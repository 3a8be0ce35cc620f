using static PelbeFen.Enums;
using System;

namespace AlroRex.Events
{
    /// <summary>
    /// Fan-out event published when a checkbox in either the Fix-tab app-tree
    /// or the Scan-tab app-list changes. Both sides subscribe and update
    /// themselves to reflect the new state, so the two surfaces stay in
    /// visual sync.
    /// </summary>
    public class ScanProductSelectionChangedEvent
    {
        /// <summary>
        /// Subscribers must not publish this again when they handle it, or the two surfaces would
        /// keep answering each other.
        /// </summary>
        public ScanProductSelectionChangedEvent(ScanTabTarget target, Guid productId, bool isSelected)
        {
            Target = target;
            ProductId = productId;
            IsSelected = isSelected;
        }

        /// <summary>
        /// The Target field selects the scan list whose row, identified by ProductId, was toggled.
        /// </summary>
        public ScanTabTarget Target { get; }
        public Guid ProductId { get; }
        public bool IsSelected { get; }
    }

    /// <summary>
    /// Inverse direction of <see cref="ScanProductSelectionChangedEvent"/>:
    /// fan-out from the Fix-tab app tree back to the Scan tab so a selection
    /// made in the tree ripples to the visible Scan list for the active
    /// <see cref="ScanTabTarget"/>.
    /// </summary>
    public class TreeProductSelectionChangedEvent
    {
        /// <summary>
        /// This mirrors the scan-side event, so the same warning about publishing again applies.
        /// </summary>
        public TreeProductSelectionChangedEvent(ScanTabTarget target, Guid productId, bool isSelected)
        {
            Target = target;
            ProductId = productId;
            IsSelected = isSelected;
        }

        public ScanTabTarget Target { get; }
        public Guid ProductId { get; }
        public bool IsSelected { get; }
    }
}
