/*
 * Picks the highest release channel the caller allows from four version numbers, and keeps
 * per-ring delay values keyed by ring index. GetGreaterVersionNumber calls GetGreaterRelease and
 * returns the version of the channel it chose.
 */
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;

namespace TordeNia
{
	public class AvailableReleases
	{
		public Version MinimumVersion
		{
			get;
			set;
		}

		public Version PreviewVersionNumber
		{
			get;
			set;
		}

		public Version InternalPreviewVersionNumber
		{
			get;
			set;
		}

		public Version PrivatePreviewVersionNumber
		{
			get;
			set;
		}

		public Version ProductionVersionNumber
		{
			get;
			set;
		}

		public ReleaseType GetGreaterRelease(bool allowPreviewBuilds, bool allowInternalPreviewBuilds, bool allowPrivatePreviewBuilds = false)
		{
			// Production is the baseline. Preview, private preview and internal preview are then
			// tried in that order, and each replaces the current best only when allowed and
			// strictly higher, so a tie keeps the earlier channel. Example: production 2.0,
			// preview 2.1 and internal 2.1, both allowed, gives Preview.
			ReleaseType result = ReleaseType.Production;
			Version version = ProductionVersionNumber;
			if (allowPreviewBuilds && IsHigherThan(PreviewVersionNumber, version))
			{
				result = ReleaseType.Preview;
				version = PreviewVersionNumber;
			}
			if (allowPrivatePreviewBuilds && IsHigherThan(PrivatePreviewVersionNumber, version))
			{
				result = ReleaseType.PrivatePreview;
				version = PrivatePreviewVersionNumber;
			}
			if (allowInternalPreviewBuilds && IsHigherThan(InternalPreviewVersionNumber, version))
			{
				result = ReleaseType.InternalPreview;
			}
			return result;
		}

		public Version GetGreaterVersionNumber(bool allowPreviewBuilds, bool allowInternalPreviewBuilds, bool allowPrivatePreviewBuilds = false)
		{
			ReleaseType greaterRelease = GetGreaterRelease(allowPreviewBuilds, allowInternalPreviewBuilds, allowPrivatePreviewBuilds);
			if (greaterRelease == ReleaseType.InternalPreview)
			{
				return InternalPreviewVersionNumber;
			}
			if (greaterRelease == ReleaseType.PrivatePreview)
			{
				return PrivatePreviewVersionNumber;
			}
			if (greaterRelease == ReleaseType.Preview)
			{
				return PreviewVersionNumber;
			}
			return ProductionVersionNumber;
		}

		/// <summary>
		/// A null candidate never wins, and a null current loses to any non-null candidate, so a
		/// missing production version gives way to any allowed preview.
		/// </summary>
		private static bool IsHigherThan(Version candidate, Version current)
		{
			if (candidate == null)
			{
				return false;
			}
			if (current == null)
			{
				return true;
			}
			return candidate.CompareTo(current) > 0;
		}

		public Dictionary<int, int> Rings { get; } = new Dictionary<int, int>();

		public DateTime Timestamp { get; set; } = DateTime.MinValue;

		public int GetMaxDelay(int ringIndex)
		{
			if (Rings.ContainsKey(ringIndex))
			{
				return Rings[ringIndex];
			}
			return 0;
		}

		public int GetMinDelay(int ringIndex)
		{
			// The minimum is one past the previous ring's stored value and needs both rings
			// present; ring 0 or a gap gives 0. Example: Rings {0: 3, 1: 7} gives a minimum of 4
			// and a maximum of 7 for ring 1.
			if (ringIndex != 0 && Rings.ContainsKey(ringIndex) && Rings.ContainsKey(ringIndex - 1))
			{
				return 1 + Rings[ringIndex - 1];
			}
			return 0;
		}
	}
}
