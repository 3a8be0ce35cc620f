/*
 * Holds one editable sync schedule entry for a settings list and turns it back into a new
 * SyncScheduleEntry through ToModel. Load copies the entry into private fields and a
 * SyncScheduleModelWrapper without raising notifications. After that, each setter raises the names
 * of the computed summaries and validation properties that read it, so bound text stays current.
 * Conflict data arrives from outside through SetConflicts, which rebuilds ConflictRows and raises
 * every conflict property at once. Tenant choices are a filtered list of options plus any stored
 * tenant IDs that match no configured tenant. GetScheduleHash combines the editable values into
 * one integer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;

using AlroRex.Services.Interfaces;
using TordeNia;
using TordeNia.Intune;
using CalteVan.UIResources;
using CalteVan.Wrapper;

using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    public class SyncScheduleEntryViewModel : BindableBase
    {
        /// <summary>
        /// Names longer than this raise a validation warning, and ToModel cuts them to this length
        /// through ClampName.
        /// </summary>
        private const int MaxNameLength = 64;

        private readonly ISyncScheduleService _syncScheduleService;
        private string _name;
        private bool _enabled;
        private bool _hasDuplicateName;
        private bool _wsusSelected;
        private bool _configMgrSelected;
        private bool _intuneAppsSelected;
        private bool _intuneUpdatesSelected;
        private bool _priorityOnly;
        private ScheduleOverlapBehavior _overlapBehavior;
        private bool _showWsusTarget;
        private bool _showConfigMgrTarget;
        private bool _showIntuneTarget;
        private string _tenantFilter;

        /// <summary>
        /// Passes no tenants and a false license flag. As a result TenantOptions stays empty and
        /// ShowTenantPicker is always false for entries built this way.
        /// </summary>
        public SyncScheduleEntryViewModel(
            SyncScheduleEntry model,
            ISyncScheduleService syncScheduleService,
            bool isPrimary,
            bool showWsusTarget,
            bool showConfigMgrTarget,
            bool showIntuneTarget)
            : this(
                model,
                syncScheduleService,
                isPrimary,
                showWsusTarget,
                showConfigMgrTarget,
                showIntuneTarget,
                configuredTenants: null,
                isMspLicense: false)
        {
        }

        /// <summary>
        /// Holds selected tenant IDs from the loaded scope that match no configured tenant. They
        /// are kept so ToModel and GetScheduleHash still carry them, even though no option in
        /// TenantOptions shows them.
        /// </summary>
        private List<string> _unknownTenantIds = new List<string>();

        public ObservableCollection<ScheduleTenantOption> TenantOptions { get; } =
            new ObservableCollection<ScheduleTenantOption>();

        /// <summary>
        /// Holds the list last given to SetConflicts. It starts empty, so HasConflict is false
        /// until conflicts are set.
        /// </summary>
        private IReadOnlyList<AlroRex.Scheduling.SyncScheduleConflict> _conflicts =
            new List<AlroRex.Scheduling.SyncScheduleConflict>();

        /// <summary>
        /// Holds the names of schedules reported as running in parallel with this one. SetConflicts
        /// replaces the list.
        /// </summary>
        private List<string> _parallelNames = new List<string>();

        public ObservableCollection<ScheduleConflictRowViewModel> ConflictRows { get; } =
            new ObservableCollection<ScheduleConflictRowViewModel>();

        /// <summary>
        /// Sets the visibility flags before Load runs. GetTargets reads those flags, so the first
        /// ToModel call already drops hidden targets.
        /// </summary>
        public SyncScheduleEntryViewModel(
            SyncScheduleEntry model,
            ISyncScheduleService syncScheduleService,
            bool isPrimary,
            bool showWsusTarget,
            bool showConfigMgrTarget,
            bool showIntuneTarget,
            IEnumerable<Tenant> configuredTenants,
            bool isMspLicense)
        {
            _syncScheduleService = syncScheduleService;
            IsPrimary = isPrimary;
            ShowWsusTarget = showWsusTarget;
            ShowConfigMgrTarget = showConfigMgrTarget;
            ShowIntuneTarget = showIntuneTarget;
            IsMspLicense = isMspLicense;
            // A null model gets a fresh Guid, so each new unsaved entry still has its own identity
            // for conflict matching.
            Id = model?.Id ?? Guid.NewGuid();
            // A null model is loaded as a default SyncScheduleEntry.
            Load(model ?? new SyncScheduleEntry(), configuredTenants);
        }

        public Guid Id { get; }

        public bool IsPrimary { get; }

        public bool ShowWsusTarget
        {
            get => _showWsusTarget;
            private set
            {
                SetProperty(ref _showWsusTarget, value);
            }
        }

        public bool ShowConfigMgrTarget
        {
            get => _showConfigMgrTarget;
            private set
            {
                SetProperty(ref _showConfigMgrTarget, value);
            }
        }

        public bool ShowIntuneTarget
        {
            get => _showIntuneTarget;
            private set
            {
                // ShowTenantPicker depends on this flag, so it is raised only when the value
                // actually changes.
                if (SetProperty(ref _showIntuneTarget, value))
                    RaisePropertyChanged(nameof(ShowTenantPicker));
            }
        }

        public bool IsMspLicense { get; }

        public SyncScheduleModelWrapper Recurrence { get; private set; }

        /// <summary>
        /// ScopeSummary and NextRunSummary build their model through GetTargets, which leaves out
        /// hidden targets, so changing visibility can change them even when no selection changes.
        /// </summary>
        public void UpdateTargetVisibility(bool showWsusTarget, bool showConfigMgrTarget, bool showIntuneTarget)
        {
            ShowWsusTarget = showWsusTarget;
            ShowConfigMgrTarget = showConfigMgrTarget;
            ShowIntuneTarget = showIntuneTarget;
            RaiseScopePropertiesChanged();
        }

        /// <summary>
        /// All four conditions must hold. For example, an MSP license, a visible Intune target,
        /// Intune Updates selected and at least one configured tenant show the picker. Without the
        /// MSP license it stays hidden.
        /// </summary>
        public bool ShowTenantPicker => IsMspLicense && ShowIntuneTarget && (IntuneAppsSelected || IntuneUpdatesSelected)
            && TenantOptions.Count > 0;

        public ICollectionView TenantView { get; private set; }

        public ICommand SelectAllTenantsCommand { get; private set; }

        public ICommand ClearTenantsCommand { get; private set; }

        public string TenantFilter
        {
            get => _tenantFilter;
            set
            {
                // Refresh runs MatchesTenantFilter again over every option. TenantView is null
                // only before LoadTenantOptions has run.
                if (SetProperty(ref _tenantFilter, value))
                    TenantView?.Refresh();
            }
        }

        /// <summary>
        /// Counts only the options in TenantOptions, so unknown tenant IDs are not included. For
        /// example, 3 selected out of 10 gives "3 of 10 tenants". An empty selection reads as all
        /// enabled tenants.
        /// </summary>
        public string TenantSelectionSummary
        {
            get
            {
                var selectedCount = TenantOptions.Where(option => option.IsSelected).ToList().Count;
                if (selectedCount == 0)
                    return "All enabled tenants";

                if (selectedCount == 1)
                    return TenantOptions.First(option => option.IsSelected).Name;

                return $"{selectedCount} of {TenantOptions.Count} tenants";
            }
        }

        public string Name
        {
            get => _name;
            set
            {
                if (SetProperty(ref _name, value))
                    RaiseValidationPropertiesChanged();
            }
        }

        public bool Enabled
        {
            get => _enabled;
            set
            {
                // An unchanged value returns early, so the summaries are not raised again.
                if (!SetProperty(ref _enabled, value))
                    return;

                // Both summaries read Enabled: when it is false one shows "Disabled" and the other
                // shows "Not scheduled".
                RaisePropertyChanged(nameof(ScheduleSummary));
                RaisePropertyChanged(nameof(NextRunSummary));
            }
        }

        public bool WsusSelected
        {
            get => _wsusSelected;
            set
            {
                if (SetProperty(ref _wsusSelected, value))
                    RaiseScopePropertiesChanged();
            }
        }

        public bool ConfigMgrSelected
        {
            get => _configMgrSelected;
            set
            {
                if (SetProperty(ref _configMgrSelected, value))
                    RaiseScopePropertiesChanged();
            }
        }

        public bool IntuneAppsSelected
        {
            get => _intuneAppsSelected;
            set
            {
                // The Intune selections also control ShowTenantPicker, so they raise it on top of
                // the shared scope notifications.
                if (!SetProperty(ref _intuneAppsSelected, value))
                    return;

                RaiseScopePropertiesChanged();
                RaisePropertyChanged(nameof(ShowTenantPicker));
            }
        }

        public bool IntuneUpdatesSelected
        {
            get => _intuneUpdatesSelected;
            set
            {
                if (!SetProperty(ref _intuneUpdatesSelected, value))
                    return;

                RaiseScopePropertiesChanged();
                RaisePropertyChanged(nameof(ShowTenantPicker));
            }
        }

        public bool PriorityOnly
        {
            get => _priorityOnly;
            set
            {
                if (!SetProperty(ref _priorityOnly, value))
                    return;

                RaiseScopePropertiesChanged();
                // ShowPriorityThresholds is true when either this scope flag or the recurrence's
                // EnableSyncPriority is set.
                RaisePropertyChanged(nameof(ShowPriorityThresholds));
            }
        }

        /// <summary>
        /// The recurrence's EnableSyncPriority setting is raised from the wrapper handler in Load.
        /// PriorityOnly's setter raises this property as well.
        /// </summary>
        public bool ShowPriorityThresholds => Recurrence?.EnableSyncPriority == true || _priorityOnly;

        public ScheduleOverlapBehavior OverlapBehavior
        {
            get => _overlapBehavior;
            set
            {
                if (!SetProperty(ref _overlapBehavior, value))
                    return;

                // Both radio-style properties are raised because selecting one of them clears the
                // other.
                RaisePropertyChanged(nameof(OverlapWait));
                RaisePropertyChanged(nameof(OverlapSkip));
            }
        }

        /// <summary>
        /// A false value is ignored, so unchecking a radio button never changes the behavior. Only
        /// checking the other option moves it.
        /// </summary>
        public bool OverlapWait
        {
            get => OverlapBehavior == ScheduleOverlapBehavior.Wait;
            set
            {
                if (value)
                    OverlapBehavior = ScheduleOverlapBehavior.Wait;
            }
        }

        public bool OverlapSkip
        {
            get => OverlapBehavior == ScheduleOverlapBehavior.Skip;
            set
            {
                if (value)
                    OverlapBehavior = ScheduleOverlapBehavior.Skip;
            }
        }

        /// <summary>
        /// Another component sets this flag; the class itself does not compare names with other
        /// entries.
        /// </summary>
        public bool HasDuplicateName
        {
            get => _hasDuplicateName;
            set
            {
                if (SetProperty(ref _hasDuplicateName, value))
                    RaiseValidationPropertiesChanged();
            }
        }

        /// <summary>
        /// A name of only whitespace counts as missing. The target check looks at selections only
        /// and ignores whether a target is visible.
        /// </summary>
        public bool HasValidationWarning => string.IsNullOrWhiteSpace(Name)
            || HasNameTooLong
            || HasDuplicateName
            || !HasTargetSelected;

        public bool HasTargetSelected => WsusSelected || ConfigMgrSelected || IntuneAppsSelected || IntuneUpdatesSelected;

        public bool HasNameTooLong => (Name?.Length ?? 0) > MaxNameLength;

        /// <summary>
        /// Returns the message for the first failing rule, in this order: required name, length,
        /// target, duplicate. For example, an empty name with no target gives "Name is required.".
        /// When no rule fails it returns an empty string, which matches HasValidationWarning being
        /// false.
        /// </summary>
        public string ValidationMessage
        {
            get
            {
                if (string.IsNullOrWhiteSpace(Name))
                    return "Name is required.";

                if (HasNameTooLong)
                    return $"Name must be {MaxNameLength} characters or less.";

                if (!HasTargetSelected)
                    return "Select at least one target.";

                if (HasDuplicateName)
                    return "Another schedule already uses this name.";

                return string.Empty;
            }
        }

        /// <summary>
        /// SetConflicts raises every name in this list. IsConflictProperty lets a listener tell
        /// these notifications apart from edits to the schedule.
        /// </summary>
        private static readonly string[] ConflictPropertyNames =
        {
            nameof(HasConflict),
            nameof(ConflictMessage),
            nameof(ConflictDetail),
            nameof(ConflictCount),
            nameof(ConflictCountText),
            nameof(ConflictHeading),
            nameof(HasParallelNeighbours),
            nameof(ParallelSummary)
        };

        public static bool IsConflictProperty(string propertyName)
        {
            // Array.IndexOf uses the default string equality, so the match is exact and
            // case-sensitive.
            return Array.IndexOf(ConflictPropertyNames, propertyName) >= 0;
        }

        public bool HasConflict => _conflicts.Count > 0;

        public string ConflictMessage
        {
            get
            {
                if (_conflicts.Count == 0)
                    return string.Empty;

                // Names are deduplicated without regard to case. Two names read "A and B", while
                // three or more read "A and 2 more".
                var others = _conflicts.Select(OtherName).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                var list = others.Count <= 2 ? string.Join(" and ", others) : $"{others[0]} and {others.Count - 1} more";
                return $"Overlaps with {list}. Overlapping runs will queue.";
            }
        }

        public string ConflictDetail
        {
            get
            {
                if (_conflicts.Count == 0)
                    return string.Empty;

                // Writes one line per conflict, in the order SetConflicts received them. Each line
                // lists the shared resources through DescribeResource and the first overlap in the
                // general short date and time format.
                var lines = _conflicts.Select(c =>
                    $"{OtherName(c)}: both use "
                    + string.Join(", ", c.SharedResources.Select(DescribeResource))
                    + $". First overlap {c.FirstOverlapLocal.ToString("g", CultureInfo.CurrentCulture)}.");
                return string.Join(Environment.NewLine, lines)
                    + Environment.NewLine
                    + "The later run waits until the earlier one finishes. Change the time or scope to run them in parallel.";
            }
        }

        public void SetConflicts(IEnumerable<AlroRex.Scheduling.SyncScheduleConflict> conflicts)
        {
            // With no lookup the rows fall back to names stored in the conflicts and have no
            // recurrence. With no navigation delegate the rows get none. The parallel-name list is
            // cleared.
            SetConflicts(conflicts, lookup: null, goTo: null, parallelNames: null);
        }

        public void SetConflicts(
            IEnumerable<AlroRex.Scheduling.SyncScheduleConflict> conflicts,
            Func<Guid, SyncScheduleEntryViewModel> lookup,
            Action<Guid> goTo,
            IEnumerable<string> parallelNames)
        {
            // Copies the input into a list once, so later reads do not enumerate the caller's
            // sequence again. Null becomes an empty list.
            _conflicts = (conflicts ?? Enumerable.Empty<AlroRex.Scheduling.SyncScheduleConflict>()).ToList();

            ConflictRows.Clear();
            // Rows are rebuilt from scratch and sorted by first overlap, so the earliest clash
            // appears first. The _conflicts list itself keeps the caller's order.
            foreach (var conflict in _conflicts.OrderBy(c => c.FirstOverlapLocal))
            {
                // A conflict names two schedules, and the other side is whichever is not this
                // entry. For example, if ScheduleIdA equals Id, the row points at ScheduleIdB.
                var otherId = conflict.ScheduleIdA == Id ? conflict.ScheduleIdB : conflict.ScheduleIdA;
                // When the lookup finds the other entry, its current name and recurrence are used.
                // The name saved in the conflict is only a fallback.
                var other = lookup?.Invoke(otherId);
                // Takes the expected duration of the other schedule, the same side chosen for
                // otherId.
                var otherDuration = conflict.ScheduleIdA == Id
                    ? conflict.ExpectedDurationMinutesB
                    : conflict.ExpectedDurationMinutesA;

                ConflictRows.Add(new ScheduleConflictRowViewModel(
                    otherId,
                    other?.Name ?? OtherName(conflict),
                    other?.Recurrence,
                    conflict.SharedResources.Select(ShortResourceName).Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
                    FormatOverlap(conflict.FirstOverlapLocal, conflict.FirstOverlapEndLocal),
                    otherDuration,
                    conflict.OverlapCount,
                    goTo));
            }

            // Rebuilt before the notifications below, so ParallelSummary and HasParallelNeighbours
            // read the new list.
            _parallelNames = (parallelNames ?? Enumerable.Empty<string>()).ToList();

            foreach (var propertyName in ConflictPropertyNames)
                RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// Counts the rebuilt rows. SetConflicts adds one row per conflict, so this equals the
        /// conflict count.
        /// </summary>
        public int ConflictCount => ConflictRows.Count;

        public string ConflictCountText => ConflictCount == 1 ? "1 conflict" : $"{ConflictCount} conflicts";

        public string ConflictHeading => ConflictCount == 1
            ? "This schedule overlaps with 1 other schedule"
            : $"This schedule overlaps with {ConflictCount} other schedules";

        public bool HasParallelNeighbours => _parallelNames.Count > 0;

        public string ParallelSummary
        {
            get
            {
                if (_parallelNames.Count == 0)
                    return string.Empty;

                // Shows at most three names. Five names read "A, B, C and 2 more", and two names
                // read "A, B".
                var quoted = _parallelNames.Count <= 3
                    ? string.Join(", ", _parallelNames)
                    : string.Join(", ", _parallelNames.Take(3)) + $" and {_parallelNames.Count - 3} more";
                var count = _parallelNames.Count == 1 ? "1 schedule" : $"{_parallelNames.Count} schedules";
                return $"Runs alongside {count} ({quoted}). They use different targets, so they run in parallel.";
            }
        }

        /// <summary>
        /// An end at or before the start shows only the start day and time. An end on the same date
        /// adds only its time, and an end on a later date adds its weekday as well. Formats follow
        /// the current culture.
        /// </summary>
        private static string FormatOverlap(DateTime start, DateTime end)
        {
            var culture = CultureInfo.CurrentCulture;
            var day = start.ToString("ddd d MMM", culture);
            var time = start.ToString("t", culture);
            if (end <= start)
                return day + " " + time;

            var endPart = end.Date == start.Date ? end.ToString("t", culture) : end.ToString("ddd", culture) + " " + end.ToString("t", culture);
            return day + " " + time + " - " + endPart;
        }

        /// <summary>
        /// Produces shorter labels for conflict rows than DescribeResource. SUP and maintenance
        /// keys are caught first. A tenant key becomes the bare tenant name once the "Intune tenant
        /// " prefix is removed, and an unmatched tenant stays "Intune".
        /// </summary>
        private string ShortResourceName(string key)
        {
            if (AlroRex.Scheduling.SyncScheduleConflictDetector.IsIntuneAllTenantsKey(key))
                return "Intune";

            if (string.Equals(key, "sup", StringComparison.OrdinalIgnoreCase))
                return "SUP sync";

            if (string.Equals(key, "maintenance", StringComparison.OrdinalIgnoreCase))
                return "Maintenance";

            var description = DescribeResource(key);
            const string prefix = "Intune tenant ";
            return description.StartsWith(prefix, StringComparison.Ordinal) ? description.Substring(prefix.Length) : description;
        }

        /// <summary>
        /// Picks the name from the side of the conflict that is not this entry, using the same rule
        /// as the row builder.
        /// </summary>
        private string OtherName(AlroRex.Scheduling.SyncScheduleConflict conflict)
        {
            return conflict.ScheduleIdA == Id ? conflict.ScheduleNameB : conflict.ScheduleNameA;
        }

        internal string DescribeResources(IEnumerable<string> keys)
        {
            // A null sequence gives an empty string instead of throwing.
            return string.Join(", ", (keys ?? Enumerable.Empty<string>()).Select(DescribeResource));
        }

        /// <summary>
        /// Matches keys without regard to case. Per-tenant Intune keys are resolved against
        /// TenantOptions, so a tenant that is not configured reads as "Intune". An unrecognised key
        /// is returned unchanged, and a null key returns null.
        /// </summary>
        internal string DescribeResource(string key)
        {
            if (string.Equals(key, "wsus", StringComparison.OrdinalIgnoreCase))
                return "WSUS";

            if (string.Equals(key, "cm", StringComparison.OrdinalIgnoreCase))
                return "ConfigMgr";

            if (key != null && key.StartsWith("intune:", StringComparison.OrdinalIgnoreCase))
            {
                if (AlroRex.Scheduling.SyncScheduleConflictDetector.IsIntuneAllTenantsKey(key))
                    return "all Intune tenants";

                // The tenant ID parsed from the key is compared with option IDs without regard to
                // case. Option IDs come from Guid.ToString in LoadTenantOptions.
                AlroRex.Scheduling.SyncScheduleConflictDetector.TryParseIntuneKey(key, out _, out var tenantId);
                var option = TenantOptions.FirstOrDefault(candidate => string.Equals(candidate.Id, tenantId, StringComparison.OrdinalIgnoreCase));
                return option == null ? "Intune" : "Intune tenant " + option.Name;
            }

            if (string.Equals(key, "sup", StringComparison.OrdinalIgnoreCase))
                return "the ConfigMgr SUP sync";

            if (string.Equals(key, "maintenance", StringComparison.OrdinalIgnoreCase))
                return "maintenance";

            return key;
        }

        /// <summary>
        /// Summarises the wrapper's current model, not a copy built by ToModel.
        /// </summary>
        public string ScheduleSummary => Enabled ? BuildScheduleSummary(Recurrence?.Model) : "Disabled";

        /// <summary>
        /// Goes through ToModel, so hidden targets are left out and unknown tenant IDs are counted.
        /// </summary>
        public string ScopeSummary => BuildScopeSummary(ToModel().Scope);

        public string NextRunSummary
        {
            get
            {
                // Load turns Never into Daily, so this check matters only after the recurrence is
                // later set to Never.
                if (!Enabled || Recurrence?.ScheduleType == SyncScheduleType.Never)
                    return "Not scheduled";

                try
                {
                    // Forces the service to recalculate from a fresh model on each read. A missing
                    // service or a null date gives "Not scheduled".
                    return _syncScheduleService?.GetNextSyncDate(ToModel(), forceRecalculate: true)?.ToString("g", CultureInfo.CurrentCulture)
                        ?? "Not scheduled";
                }
                catch
                {
                    // Any exception from the service is shown as text, so a binding read never
                    // throws.
                    return "Not available";
                }
            }
        }

        public SyncScheduleEntry ToModel()
        {
            // Builds a new entry and a new SyncScheduleModel on each call. A missing wrapper falls
            // back to default recurrence values.
            var model = Recurrence?.Model ?? new SyncScheduleModel();
            // A blank name is saved as "Schedule". Other names are trimmed and then cut to
            // MaxNameLength.
            return new SyncScheduleEntry
            {
                Id = Id,
                Name = ClampName(string.IsNullOrWhiteSpace(Name) ? "Schedule" : Name.Trim()),
                Enabled = Enabled,
                Recurrence = new SyncScheduleModel
                {
                    ScheduleType = model.ScheduleType,
                    HourlyInterval = model.HourlyInterval,
                    ScheduleTime = model.ScheduleTime,
                    ScheduleDay = model.ScheduleDay,
                    ScheduleDate = model.ScheduleDate,
                    ScheduleRank = model.ScheduleRank,
                    OffsetDay = model.OffsetDay,
                    AddOffsetDay = model.OffsetDay > 0,
                    RunMissedSyncOnStartup = model.RunMissedSyncOnStartup,
                    EnableSyncPriority = model.EnableSyncPriority,
                    SyncPriorityMinimumSeverity = model.SyncPriorityMinimumSeverity,
                    SyncPriorityMinimumCveCount = model.SyncPriorityMinimumCveCount
                },
                Scope = new SyncScope
                {
                    Targets = GetTargets(),
                    PriorityOnly = PriorityOnly,
                    IntuneTenantIds = GetSelectedTenantIds()
                },
                RunMissedOnStartup = Recurrence?.RunMissedSyncOnStartup ?? false,
                OverlapBehavior = OverlapBehavior
            };
        }

        /// <summary>
        /// Null and empty names are returned as they are. A 70-character name keeps its first 64
        /// characters.
        /// </summary>
        internal static string ClampName(string name)
        {
            return !string.IsNullOrEmpty(name) && name.Length > MaxNameLength
                ? name.Substring(0, MaxNameLength)
                : name;
        }

        /// <summary>
        /// Uses the 17/31 multiply-and-add pattern inside unchecked, so overflow wraps instead of
        /// throwing. It reads the raw Name rather than the trimmed one, so whitespace edits change
        /// the hash. Tenant IDs are hashed in order and without regard to case. String hash codes
        /// are not guaranteed to be stable across runs, so only compare values within one process.
        /// </summary>
        public int GetScheduleHash()
        {
            unchecked
            {
                var hash = 17;
                hash = (hash * 31) + Id.GetHashCode();
                hash = (hash * 31) + (Name ?? string.Empty).GetHashCode();
                hash = (hash * 31) + Enabled.GetHashCode();
                hash = (hash * 31) + (Recurrence?.ScheduleType.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.HourlyInterval.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.ScheduleTime.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.ScheduleDay.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.ScheduleDate.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.ScheduleRank.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.OffsetDay.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.RunMissedSyncOnStartup.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.EnableSyncPriority.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.SyncPriorityMinimumSeverity.GetHashCode() ?? 0);
                hash = (hash * 31) + (Recurrence?.SyncPriorityMinimumCveCount.GetHashCode() ?? 0);
                // GetTargets leaves out hidden targets, so hiding a selected target changes the
                // hash.
                hash = (hash * 31) + GetTargets().GetHashCode();
                hash = (hash * 31) + PriorityOnly.GetHashCode();
                hash = (hash * 31) + OverlapBehavior.GetHashCode();
                foreach (var id in GetSelectedTenantIds())
                    hash = (hash * 31) + StringComparer.OrdinalIgnoreCase.GetHashCode(id);
                return hash;
            }
        }

        /// <summary>
        /// Writes fields directly instead of using the setters, so no notifications are raised
        /// while the object is being built.
        /// </summary>
        private void Load(SyncScheduleEntry model, IEnumerable<Tenant> configuredTenants)
        {
            _name = model.Name;
            _enabled = model.Enabled;
            var recurrence = model.Recurrence ?? new SyncScheduleModel();
            // A Never schedule loads as a disabled Daily schedule, so the editor always has a real
            // recurrence to show. When the entry has a recurrence object, that object is changed
            // in place.
            if (recurrence.ScheduleType == SyncScheduleType.Never)
            {
                recurrence.ScheduleType = SyncScheduleType.Daily;
                _enabled = false;
            }
            Recurrence = new SyncScheduleModelWrapper(recurrence);
            // Any change in the wrapper refreshes both summaries. A priority change also updates
            // the threshold visibility.
            Recurrence.PropertyChanged += (s, e) =>
            {
                RaisePropertyChanged(nameof(ScheduleSummary));
                RaisePropertyChanged(nameof(NextRunSummary));
                if (e.PropertyName == nameof(SyncScheduleModelWrapper.EnableSyncPriority))
                    RaisePropertyChanged(nameof(ShowPriorityThresholds));
            };

            // A missing scope means every flag in PublishTargets.All is selected.
            var targets = model.Scope?.Targets ?? PublishTargets.All;
            _wsusSelected = targets.HasFlag(PublishTargets.Wsus);
            _configMgrSelected = targets.HasFlag(PublishTargets.ConfigMgr);
            _intuneAppsSelected = targets.HasFlag(PublishTargets.IntuneApps);
            _intuneUpdatesSelected = targets.HasFlag(PublishTargets.IntuneUpdates);
            _priorityOnly = model.Scope?.PriorityOnly ?? false;
            _overlapBehavior = model.OverlapBehavior;
            LoadTenantOptions(configuredTenants, model.Scope?.IntuneTenantIds);
        }

        private void LoadTenantOptions(IEnumerable<Tenant> configuredTenants, IEnumerable<string> selectedIds)
        {
            // Stored IDs are trimmed, blank ones are dropped, and the set matches without regard
            // to case, so upper-case GUID text still matches.
            var remainingSelection = new HashSet<string>((selectedIds ?? Enumerable.Empty<string>())
                .Where(id => !string.IsNullOrWhiteSpace(id))
                .Select(id => id.Trim()), StringComparer.OrdinalIgnoreCase);

            // Tenants that are null or have an empty Id are skipped, and they never become
            // options.
            foreach (var tenant in (configuredTenants ?? Enumerable.Empty<Tenant>())
                .Where(tenant => tenant != null && tenant.Id != Guid.Empty))
            {
                var id = tenant.Id.ToString();
                var option = new ScheduleTenantOption(
                    id,
                    GetTenantDisplayName(tenant),
                    remainingSelection.Remove(id),
                    OnTenantSelectionChanged);
                TenantOptions.Add(option);
            }

            _unknownTenantIds = remainingSelection.ToList();
            // The view filters by TenantFilter, and both commands act only on the options the view
            // shows.
            TenantView = new ListCollectionView(TenantOptions) { Filter = MatchesTenantFilter };
            SelectAllTenantsCommand = new DelegateCommand(() => SetVisibleTenantsSelected(true));
            ClearTenantsCommand = new DelegateCommand(() => SetVisibleTenantsSelected(false));
        }

        private bool MatchesTenantFilter(object item)
        {
            // A blank filter shows every option.
            if (string.IsNullOrWhiteSpace(_tenantFilter))
                return true;

            var option = item as ScheduleTenantOption;
            // Matches the trimmed filter anywhere in the name, ignoring case. An option with a
            // null name fails the lifted comparison and stays hidden while a filter is set.
            return option != null && option.Name?.IndexOf(_tenantFilter.Trim(), StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private void SetVisibleTenantsSelected(bool isSelected)
        {
            // Only options that pass the current filter change; hidden options keep their state.
            // Each change calls OnTenantSelectionChanged through the option.
            foreach (var option in TenantView.Cast<ScheduleTenantOption>().ToList())
                option.IsSelected = isSelected;
        }

        /// <summary>
        /// Each option calls this when its selection changes, so the summary and the
        /// scope-dependent properties stay current.
        /// </summary>
        private void OnTenantSelectionChanged()
        {
            RaisePropertyChanged(nameof(TenantSelectionSummary));
            RaiseScopePropertiesChanged();
        }

        private List<string> GetSelectedTenantIds()
        {
            // Selected options come first in display order, then unknown IDs, with duplicates
            // removed without regard to case. An empty result is what TenantSelectionSummary calls
            // all enabled tenants.
            return TenantOptions.Where(option => option.IsSelected).Select(option => option.Id).Concat(_unknownTenantIds)
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        /// <summary>
        /// Falls back from the organization name to the friendly name, then to the Entra tenant ID,
        /// and finally to the tenant's own Id.
        /// </summary>
        private static string GetTenantDisplayName(Tenant tenant)
        {
            if (!string.IsNullOrWhiteSpace(tenant.OrganizationName))
                return tenant.OrganizationName;

            var friendly = tenant.AuthenticationSettings?.FriendlyName;
            if (!string.IsNullOrWhiteSpace(friendly))
                return friendly;

            return tenant.EntraTenantId != Guid.Empty ? tenant.EntraTenantId.ToString() : tenant.Id.ToString();
        }

        /// <summary>
        /// A target counts only if it is both selected and visible. For example, WSUS selected
        /// while ShowWsusTarget is false gives None.
        /// </summary>
        private PublishTargets GetTargets()
        {
            var targets = PublishTargets.None;
            if (ShowWsusTarget && WsusSelected)
                targets |= PublishTargets.Wsus;
            if (ShowConfigMgrTarget && ConfigMgrSelected)
                targets |= PublishTargets.ConfigMgr;
            if (ShowIntuneTarget && IntuneAppsSelected)
                targets |= PublishTargets.IntuneApps;
            if (ShowIntuneTarget && IntuneUpdatesSelected)
                targets |= PublishTargets.IntuneUpdates;

            return targets;
        }

        /// <summary>
        /// ToModel reads every scope field, so any of them can change the scope summary, the next
        /// run and validation.
        /// </summary>
        private void RaiseScopePropertiesChanged()
        {
            RaisePropertyChanged(nameof(ScopeSummary));
            RaisePropertyChanged(nameof(HasTargetSelected));
            RaisePropertyChanged(nameof(NextRunSummary));
            RaiseValidationPropertiesChanged();
        }

        private void RaiseValidationPropertiesChanged()
        {
            RaisePropertyChanged(nameof(HasValidationWarning));
            RaisePropertyChanged(nameof(ValidationMessage));
        }

        /// <summary>
        /// Times use the short time format. For example, an Hourly schedule with interval 4 reads
        /// "Every 4 hours".
        /// </summary>
        private static string BuildScheduleSummary(SyncScheduleModel model)
        {
            if (model == null || model.ScheduleType == SyncScheduleType.Never)
                return "Never";

            switch (model.ScheduleType)
            {
                case SyncScheduleType.Hourly:
                    return $"Every {model.HourlyInterval} hours";
                case SyncScheduleType.Daily:
                    return $"Daily at {model.ScheduleTime:t}";
                case SyncScheduleType.Weekly:
                    return $"Weekly on {model.ScheduleDay} at {model.ScheduleTime:t}";
                case SyncScheduleType.Monthly:
                    return $"Monthly on day {model.ScheduleDate} at {model.ScheduleTime:t}";
                case SyncScheduleType.DayOfTheNthWeek:
                {
                    var ranks = new[] { "First", "Second", "Third", "Fourth", "Last" };
                    // ScheduleRank indexes the ranks array, and values outside 0 to 4 fall back to
                    // "First".
                    var rank = model.ScheduleRank >= 0 && model.ScheduleRank < ranks.Length ? ranks[model.ScheduleRank] : "First";
                    // The offset shows only when AddOffsetDay is set and OffsetDay is positive.
                    // For example, 2 gives " +2 days" and 1 gives " +1 day".
                    var offset = model.AddOffsetDay && model.OffsetDay > 0
                        ? $" +{model.OffsetDay} day{(model.OffsetDay == 1 ? string.Empty : "s")}"
                        : string.Empty;
                    return $"{rank} {model.ScheduleDay} of the month{offset} at {model.ScheduleTime:t}";
                }
                case SyncScheduleType.LastWeekDayOfTheMonth:
                    return $"Last {model.ScheduleDay} of the month at {model.ScheduleTime:t}";
                case SyncScheduleType.LastDayOfTheMonth:
                    return $"Last day of the month at {model.ScheduleTime:t}";
                // Any other type shows its enum name.
                default:
                    return $"{model.ScheduleType} at {model.ScheduleTime:t}";
            }
        }

        /// <summary>
        /// A null scope is treated as PublishTargets.All. For example, Wsus and IntuneApps with two
        /// tenant IDs and PriorityOnly read "WSUS, Intune Apps, 2 tenants, Priority only".
        /// </summary>
        internal static string BuildScopeSummary(SyncScope scope)
        {
            var parts = new List<string>();
            var targets = scope?.Targets ?? PublishTargets.All;
            if (targets.HasFlag(PublishTargets.Wsus))
                parts.Add("WSUS");
            if (targets.HasFlag(PublishTargets.ConfigMgr))
                parts.Add("ConfigMgr");
            // HasFlag with both Intune flags is true only when both are set, so that case reads
            // simply "Intune".
            if (targets.HasFlag(PublishTargets.IntuneApps | PublishTargets.IntuneUpdates))
                parts.Add("Intune");
            else if (targets.HasFlag(PublishTargets.IntuneApps))
                parts.Add("Intune Apps");
            else if (targets.HasFlag(PublishTargets.IntuneUpdates))
                parts.Add("Intune Updates");
            if (scope?.IntuneTenantIds?.Count > 0)
                parts.Add(scope.IntuneTenantIds.Count == 1 ? "1 tenant" : $"{scope.IntuneTenantIds.Count} tenants");
            if (scope?.PriorityOnly == true)
                parts.Add("Priority only");

            // "No targets" appears only when there are no target flags, no tenant IDs and no
            // priority flag.
            return parts.Count > 0 ? string.Join(", ", parts) : "No targets";
        }
    }
}
