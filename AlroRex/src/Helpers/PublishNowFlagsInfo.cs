/*
 * Holds the result of one PublishNow scan across three package sources and four product types. Ten
 * booleans say whether any flag is set for each pair, and ten lists hold the flagged products for
 * the same pairs. FlagHelper.GetAllPublishNowFlags fills every member.
 */
using System.Collections.Generic;
using TordeNia;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Tells which PublishNow flags are set and which products are flagged, per package source and type.
    /// </summary>
    public class PublishNowFlagsInfo
    {
        /// <summary>
        /// "Public" fields cover the RallaTix package source. Custom and WinGet fields cover those
        /// sources.
        /// </summary>
        public bool ConfigMgrPublic { get; set; }
        public bool WsusPublic { get; set; }
        public bool IntuneAppsPublic { get; set; }
        public bool IntuneUpdatesPublic { get; set; }
        public bool ConfigMgrCustomApps { get; set; }
        public bool IntuneCustomApps { get; set; }
        public bool IntuneCustomUpdates { get; set; }
        public bool ConfigMgrWinGetApps { get; set; }
        public bool IntuneWinGetApps { get; set; }
        public bool IntuneWinGetUpdates { get; set; }

        /// <summary>
        /// Reads only the ten booleans, never the lists. Setting a list without its matching
        /// boolean leaves this false.
        /// </summary>
        public bool HasAnyPublishNowFlag =>
            ConfigMgrPublic || WsusPublic || IntuneAppsPublic || IntuneUpdatesPublic ||
            ConfigMgrCustomApps || IntuneCustomApps || IntuneCustomUpdates ||
            ConfigMgrWinGetApps || IntuneWinGetApps || IntuneWinGetUpdates;

        /// <summary>
        /// These lists are null until assigned. When GetAllPublishNowFlags fills them, a pair with
        /// nothing flagged gets an empty list, not null, which lets its debug log read each Count
        /// safely.
        /// </summary>
        public List<ProductFlags> WsusUpdatesFlagged { get; set; }
        public List<ProductFlags> ConfigMgrAppsFlagged { get; set; }
        public List<ProductFlags> IntuneAppsFlagged { get; set; }
        public List<ProductFlags> IntuneUpdatesFlagged { get; set; }
        public List<ProductFlags> ConfigMgrCustomAppsFlagged { get; set; }
        public List<ProductFlags> IntuneCustomAppsFlagged { get; set; }
        public List<ProductFlags> IntuneCustomUpdatesFlagged { get; set; }
        public List<ProductFlags> ConfigMgrWinGetAppsFlagged { get; set; }
        public List<ProductFlags> IntuneWinGetAppsFlagged { get; set; }
        public List<ProductFlags> IntuneWinGetUpdatesFlagged { get; set; }
    }
}
