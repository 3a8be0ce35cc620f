/*
 * Holds the version number of each release channel and a table of ring delays. GetGreaterRelease
 * picks the highest allowed channel, and GetGreaterVersionNumber maps that choice back to its
 * version. GetMinDelay and GetMaxDelay read Rings, where each key is a ring index.
 */
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;

#pragma warning disable CS1591

namespace TordeNia
{
  public class AvailableReleases
  {
    public Version MinimumVersion { get; set; }

    public Version PreviewVersionNumber { get; set; }

    public Version InternalPreviewVersionNumber { get; set; }

    public Version PrivatePreviewVersionNumber { get; set; }

    public Version ProductionVersionNumber { get; set; }

    public ReleaseType GetGreaterRelease(
      bool allowPreviewBuilds,
      bool allowInternalPreviewBuilds,
      bool allowPrivatePreviewBuilds = false)
    {
      // Production is the starting point and the fallback, even when its version is null.
      // Candidates are checked in the order Preview, PrivatePreview, InternalPreview, and each
      // must be strictly higher than the best so far. For example, with Production 1.0, Preview
      // 1.2 and InternalPreview 1.2, both allowed, the result is Preview because 1.2 is not higher
      // than 1.2.
      ReleaseType releaseType = ReleaseType.Production;
      Version version = this.ProductionVersionNumber;
      if (allowPreviewBuilds && AvailableReleases.IsHigherThan(this.PreviewVersionNumber, version))
      {
        releaseType = ReleaseType.Preview;
        version = this.PreviewVersionNumber;
      }
      if (allowPrivatePreviewBuilds && AvailableReleases.IsHigherThan(this.PrivatePreviewVersionNumber, version))
      {
        releaseType = ReleaseType.PrivatePreview;
        version = this.PrivatePreviewVersionNumber;
      }
      // version is not updated here because no comparison follows.
      if (allowInternalPreviewBuilds && AvailableReleases.IsHigherThan(this.InternalPreviewVersionNumber, version))
        releaseType = ReleaseType.InternalPreview;
      return releaseType;
    }

    public Version GetGreaterVersionNumber(
      bool allowPreviewBuilds,
      bool allowInternalPreviewBuilds,
      bool allowPrivatePreviewBuilds = false)
    {
      ReleaseType greaterRelease = this.GetGreaterRelease(allowPreviewBuilds, allowInternalPreviewBuilds, allowPrivatePreviewBuilds);
      if (greaterRelease == ReleaseType.InternalPreview)
        return this.InternalPreviewVersionNumber;
      if (greaterRelease == ReleaseType.PrivatePreview)
        return this.PrivatePreviewVersionNumber;
      return greaterRelease == ReleaseType.Preview ? this.PreviewVersionNumber : this.ProductionVersionNumber;
    }

    private static bool IsHigherThan(Version candidate, Version current)
    {
      // A null candidate never wins, and any non-null candidate beats a null current version.
      if (candidate == null)
        return false;
      return current == null || candidate.CompareTo(current) > 0;
    }

    public int GetMaxDelay(int ringIndex)
    {
      // A ring missing from Rings gives 0.
      return this.Rings.ContainsKey(ringIndex) ? this.Rings[ringIndex] : 0;
    }

    public int GetMinDelay(int ringIndex)
    {
      // For example, with Rings {0:0, 1:3, 2:7}, GetMinDelay(2) is 1 + 3 = 4 and GetMaxDelay(2) is
      // 7. Ring 0 gives 0, and so does a ring with no entry for itself or for the ring before it.
      return ringIndex == 0 || !this.Rings.ContainsKey(ringIndex) || !this.Rings.ContainsKey(ringIndex - 1) ? 0 : 1 + this.Rings[ringIndex - 1];
    }

    public Dictionary<int, int> Rings { get; } = new Dictionary<int, int>();

    /// <summary>
    /// MinValue is the default until a caller sets the timestamp.
    /// </summary>
    public DateTime Timestamp { get; set; } = DateTime.MinValue;
  }
}
