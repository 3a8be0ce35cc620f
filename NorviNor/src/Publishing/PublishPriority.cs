using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia;
using TordeNia.Licensing;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Priority settings of one schedule recurrence: a package qualifies for a priority-only run when
    /// it meets each active trigger (severity at or above MinimumSeverity, CVE count at or above
    /// MinimumCveCount).
    /// </summary>
    public sealed class PublishPriorityOptions
    {
        public PublishPriorityOptions(bool enabled, UpdateSeverity minimumSeverity, int minimumCveCount)
        {
            Enabled = enabled;
            MinimumSeverity = minimumSeverity;
            MinimumCveCount = minimumCveCount;
        }

        /// <summary>The recurrence defaults: enabled, Critical, one CVE.</summary>
        public static PublishPriorityOptions Default { get; } = new PublishPriorityOptions(true, UpdateSeverity.Critical, 1);

        public static PublishPriorityOptions Disabled { get; } = new PublishPriorityOptions(false, UpdateSeverity.Unspecified, 0);

        public bool Enabled { get; }
        public UpdateSeverity MinimumSeverity { get; }
        public int MinimumCveCount { get; }
        public bool SeverityTriggerActive => Enabled && MinimumSeverity != UpdateSeverity.Unspecified;
        public bool CveTriggerActive => Enabled && MinimumCveCount > 0;
    }

    /// <summary>
    /// The rank of one package in a publishing plan: higher severity first, then more CVEs.
    /// </summary>
    public readonly struct PublishPriority : IComparable<PublishPriority>
    {
        public PublishPriority(UpdateSeverity severity, int cveCount)
        {
            Severity = severity;
            CveCount = cveCount;
        }

        public UpdateSeverity Severity { get; }
        public int CveCount { get; }

        public int CompareTo(PublishPriority other)
        {
            int bySeverity = Severity.CompareTo(other.Severity);
            return bySeverity != 0 ? bySeverity : CveCount.CompareTo(other.CveCount);
        }

        public override string ToString() => $"{Severity}/{CveCount} CVE";
    }

    public sealed class PublishWorkItem
    {
        public PublishWorkItem(Package package, PublishPriority priority, long sequence)
        {
            Package = package;
            Priority = priority;
            Sequence = sequence;
        }

        public Package Package { get; }
        public PublishPriority Priority { get; }

        /// <summary>Arrival order, which keeps equal priorities first-in first-out.</summary>
        public long Sequence { get; }
    }

    /// <summary>
    /// What a run may publish to: the licence in force and the feature flags it enables.
    /// </summary>
    public sealed class PublishGate
    {
        private readonly HashSet<FeatureFlags> _enabledFeatures;

        public PublishGate(License license, IEnumerable<FeatureFlags> enabledFeatures)
        {
            License = license;
            _enabledFeatures = new HashSet<FeatureFlags>(enabledFeatures ?? Enumerable.Empty<FeatureFlags>());
        }

        public License License { get; }
        public bool IsLicensed => License != null && License.IsActive;
        public bool Allows(FeatureFlags feature) => IsLicensed && _enabledFeatures.Contains(feature);
    }

    public sealed class SeverityCvePriorityStrategy : IPublishPriorityStrategy
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;

        public SeverityCvePriorityStrategy(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory)
        {
            _coreSettingsService = coreSettingsService;
            _logger = loggerFactory?.CreateInstance(nameof(SeverityCvePriorityStrategy));
        }

        public PublishPriority Evaluate(Package package)
        {
            var severity = ParseSeverity(Convert.ToString(package?.Sdp?.SecurityRating));
            var cves = package?.Sdp?.CommonVulnerabilitiesIds?.Cast<string>().Count(cve => !string.IsNullOrWhiteSpace(cve)) ?? 0;
            return new PublishPriority(severity, cves);
        }

        public static UpdateSeverity ParseSeverity(string rating) =>
            Enum.TryParse(rating, true, out UpdateSeverity severity) && Enum.IsDefined(typeof(UpdateSeverity), severity)
                ? severity
                : UpdateSeverity.Unspecified;

        public static PublishPriorityOptions BuildOptions(SyncScheduleModel recurrence)
        {
            if (recurrence == null || !recurrence.EnableSyncPriority)
            {
                return PublishPriorityOptions.Disabled;
            }

            return new PublishPriorityOptions(true, ParseSeverity(recurrence.SyncPriorityMinimumSeverity.ToString()), recurrence.SyncPriorityMinimumCveCount);
        }
    }

    /// <summary>Highest priority first; equal priorities in arrival order.</summary>
    public sealed class PriorityPublishingQueue : IPublishingQueue
    {
        private readonly List<PublishWorkItem> _items = new List<PublishWorkItem>();
        private readonly object _sync = new object();

        public int Count { get { lock (_sync) return _items.Count; } }

        public void Enqueue(PublishWorkItem item)
        {
            lock (_sync)
            {
                int index = _items.FindIndex(existing => Ranks(item, existing));
                _items.Insert(index < 0 ? _items.Count : index, item);
            }
        }

        public void EnqueueRange(IEnumerable<PublishWorkItem> items)
        {
            foreach (var item in items ?? Enumerable.Empty<PublishWorkItem>())
            {
                Enqueue(item);
            }
        }

        public bool TryDequeue(out PublishWorkItem item)
        {
            lock (_sync)
            {
                item = _items.FirstOrDefault();
                if (item == null)
                {
                    return false;
                }

                _items.RemoveAt(0);
                return true;
            }
        }

        public PublishWorkItem Peek()
        {
            lock (_sync) return _items.FirstOrDefault();
        }

        public IReadOnlyList<PublishWorkItem> DrainInPriorityOrder()
        {
            lock (_sync)
            {
                var drained = _items.ToList();
                _items.Clear();
                return drained.AsReadOnly();
            }
        }

        private static bool Ranks(PublishWorkItem item, PublishWorkItem before)
        {
            int byPriority = item.Priority.CompareTo(before.Priority);
            return byPriority > 0 || (byPriority == 0 && item.Sequence < before.Sequence);
        }
    }
}
