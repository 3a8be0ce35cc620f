/*
 * Collects the outcome of a duplicate resolution pass: per-item entries, the apps and directories
 * left over, and whether it was a dry run. Summary counts the entries by reason.
 */
using evlaDex.Shared.Models;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.ConfigMgr {
    public class ResolveDuplicatesResult : Model<ResolveDuplicatesResult> {
        public List<DuplicatesEntry> Entries { get; } = new List<DuplicatesEntry>();
        public List<ConfigMgrAppInfo> RemainingApps { get; set; } = new List<ConfigMgrAppInfo>();
        public List<DirectoryContentInfo> RemainingDirectories { get; set; } = new List<DirectoryContentInfo>();
        public bool DryRun { get; set; } = false;
        /// <summary>
        /// Rebuilt from Entries on each read, so it reflects entries added since the last call.
        /// </summary>
        public DuplicatesSummary Summary {
            get {
                return new DuplicatesSummary(
                                    this.Entries
                                    .GroupBy(e => e.Reason)
                                    .ToDictionary(g => g.Key, g => g.Count())
                                );
            }
        }
    }

    public class DuplicatesSummary {
        public DuplicatesSummary(Dictionary<ResolveReason, int> counts) { Counts = counts; }
        public Dictionary<ResolveReason, int> Counts { get; }
        public int Total { get => Counts.Values.Sum(); }
        public int GetCount(ResolveReason reason) {
            // A reason with no entries is absent from Counts, so it reports zero instead of
            // throwing.
            if (Counts.TryGetValue(reason, out int count)) { return count; }
            return 0;
        }
    }
}
