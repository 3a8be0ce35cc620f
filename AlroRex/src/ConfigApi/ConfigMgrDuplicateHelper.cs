using System;
using System.Collections.Generic;
using System.Linq;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Supersedence chains of the catalog's updates: which newest update each superseded update
    /// leads up to, and how far down that chain it sits.
    /// </summary>
    public static class ConfigMgrDuplicateHelper
    {
        /// <summary>One catalog update and the updates it supersedes.</summary>
        public sealed class SdpSupersedenceInfo
        {
            public Guid UpdateId { get; set; }
            public string Title { get; set; }
            public IEnumerable<Guid> SupersededPackages { get; set; }
        }

        /// <summary>
        /// Where a superseded update stands: the newest update of its chain (one that nothing
        /// supersedes) and its depth below it, 1 for an update the newest one supersedes directly.
        /// </summary>
        public sealed class SupersedenceChainInfo
        {
            public Guid LatestUpdateId { get; set; }
            public string LatestTitle { get; set; }
            public int SupersedenceIndex { get; set; }
        }

        /// <summary>
        /// Gives one entry for every update that another update supersedes. A loop in the
        /// supersedence data stops the walk at the update where it closes, and is logged.
        /// </summary>
        public static Dictionary<Guid, SupersedenceChainInfo> BuildSupersedenceChains(IEnumerable<SdpSupersedenceInfo> sdps, VelverenLogger logger)
        {
            var byId = new Dictionary<Guid, SdpSupersedenceInfo>();
            var supersededBy = new Dictionary<Guid, Guid>();
            foreach (var sdp in sdps)
            {
                byId[sdp.UpdateId] = sdp;
                foreach (var superseded in sdp.SupersededPackages ?? Enumerable.Empty<Guid>())
                {
                    if (superseded != sdp.UpdateId)
                        supersededBy[superseded] = sdp.UpdateId;
                }
            }

            var chains = new Dictionary<Guid, SupersedenceChainInfo>();
            foreach (var updateId in supersededBy.Keys)
            {
                var visited = new HashSet<Guid> { updateId };
                var latest = updateId;
                while (supersededBy.TryGetValue(latest, out var next))
                {
                    if (!visited.Add(next))
                    {
                        logger?.LogWarning($"The supersedence of update {updateId} loops back to update {next}");
                        break;
                    }
                    latest = next;
                }

                chains[updateId] = new SupersedenceChainInfo
                {
                    LatestUpdateId = latest,
                    LatestTitle = byId.TryGetValue(latest, out var latestSdp) ? latestSdp.Title : string.Empty,
                    SupersedenceIndex = visited.Count - 1
                };
            }

            return chains;
        }

        /// <summary>
        /// The vendor of an application's source folder: the name after "velveren-" of the folder
        /// segment so named; null when no segment is.
        /// </summary>
        public static string GetVendorFromSourceFolder(string sourceFolder)
        {
            return FindSegmentSuffix(sourceFolder, "velveren-");
        }

        /// <summary>
        /// The product of an application's source folder: the name after "Apr_" of the folder
        /// segment so named (".../Apr_7_zip/1/Application" gives "7_zip"); null when no segment is.
        /// </summary>
        public static string GetProductFromSourceFolder(string sourceFolder)
        {
            return FindSegmentSuffix(sourceFolder, "Apr_");
        }

        private static string FindSegmentSuffix(string path, string prefix)
        {
            if (string.IsNullOrWhiteSpace(path))
                return null;

            var segment = path.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries)
                .LastOrDefault(s => s.Length > prefix.Length && s.StartsWith(prefix, StringComparison.OrdinalIgnoreCase));
            return segment?.Substring(prefix.Length);
        }
    }
}
