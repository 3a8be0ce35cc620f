/*
 * Holds the release data parsed from the version feed: the production and preview versions, an
 * optional minimum version, a rollout timestamp and the rollout rings. It decides which channel is
 * newer and gives each ring's delay window.
 */
using PelbeFen;
using System;
using System.Collections.Generic;

namespace ZalvaTix
{
    public class AvailableReleases
    {
        public Dictionary<int, int> Rings { get; } = new Dictionary<int, int>();
        public Version PreviewVersionNumber { get; set; }
        public Version ProductionVersionNumber { get; set; }
        public DateTime Timestamp { get; set; } = DateTime.MinValue;
        public Version MinimumVersion { get; set; }

        /// <summary>
        /// Preview wins only when it is allowed, present and strictly newer. For example, with
        /// production 2.1 and preview 2.2 allowed, CompareTo returns a negative value and
        /// PreviewBuild is returned.
        /// </summary>
        public Enums.ReleaseType GetGreaterRelease(bool allowPreviewBuilds)
        {
            bool hasGreaterPreviewBuild = allowPreviewBuilds && PreviewVersionNumber != null && 0 > ProductionVersionNumber.CompareTo(PreviewVersionNumber);
            return hasGreaterPreviewBuild ? Enums.ReleaseType.PreviewBuild : Enums.ReleaseType.StableBuild;
        }

        public Version GetGreaterVersionNumber(bool allowPreviewBuilds)
        {
            return GetGreaterRelease(allowPreviewBuilds) == Enums.ReleaseType.StableBuild ? ProductionVersionNumber : PreviewVersionNumber;
        }

        public int GetMaxDelay(int ringIndex)
        {
            return (Rings.ContainsKey(ringIndex))
                ? Rings[ringIndex]
                : 0;
        }

        /// <summary>
        /// The window starts the day after the previous ring's maximum. For example, with rings
        /// {0:3, 1:7, 2:14}, ring 2 gets 8 to 14 days and ring 0 gets 0 to 3 days.
        /// </summary>
        public int GetMinDelay(int ringIndex)
        {
            return (ringIndex != 0 && Rings.ContainsKey(ringIndex) && Rings.ContainsKey(ringIndex - 1))
                ? 1 + Rings[ringIndex - 1]
                : 0;
        }
    }
}
