/*
 * Holds one sync schedule for editing. The constructor copies a SyncScheduleEntry into bindable
 * fields and a recurrence wrapper, the UI edits those fields, and ToModel builds a new
 * SyncScheduleEntry from the current state. ScopeSummary and NextRunSummary call ToModel on every
 * read, so they are never cached. Conflict data comes in from outside through SetConflicts, which
 * replaces the stored conflicts, rebuilds ConflictRows and then raises every conflict property
 * together. Setters raise change events through RaiseScopePropertiesChanged and
 * RaiseValidationPropertiesChanged, which keeps the derived text in step with the edits.
 */
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Each instance owns its own tenant options, conflict snapshot and recurrence wrapper; nothing
    /// is shared between entries except the injected schedule service.
    /// </summary>
    public class SyncScheduleEntryViewModel : BindableBase
    {
        /// <summary>
        /// Used only by NextRunSummary; when it is null the summary reads "Not scheduled" instead
        /// of throwing.
        /// </summary>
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
        /// <summary>
        /// Raw filter text; MatchesTenantFilter trims it on every comparison, so leading and
        /// trailing spaces never affect matching.
        /// </summary>
        private string _tenantFilter;
        /// <summary>
        /// Saved tenant ids that matched no configured tenant at load time. They stay invisible in
        /// the picker but are appended by GetSelectedTenantIds, so saving the entry carries them
        /// forward instead of dropping them.
        /// </summary>
        private List<string> _unknownTenantIds = new List<string>();

        public ObservableCollection<ScheduleTenantOption> TenantOptions { get; } = new ObservableCollection<ScheduleTenantOption>();

        /// <summary>
        /// Replaced as a whole by SetConflicts and never mutated in place; starts empty so every
        /// conflict getter works before the first SetConflicts call.
        /// </summary>
        private IReadOnlyList<AlroRex.Scheduling.SyncScheduleConflict> _conflicts = new List<AlroRex.Scheduling.SyncScheduleConflict>();
        /// <summary>
        /// Names of overlapping schedules that share no resource, as last passed to SetConflicts;
        /// feeds only HasParallelNeighbours and ParallelSummary.
        /// </summary>
        private List<string> _parallelNames = new List<string>();

        /// <summary>
        /// The schedule's overlapping runs as structured rows for the grid. A read-only snapshot;
        /// the whole set is replaced on each recompute rather than diffed row by row.
        /// </summary>
        public ObservableCollection<ScheduleConflictRowViewModel> ConflictRows { get; } = new ObservableCollection<ScheduleConflictRowViewModel>();

        /// <summary>
        /// Passes no tenants and a false license flag, so entries built this way get an empty
        /// tenant picker and ShowTenantPicker stays false.
        /// </summary>
        public SyncScheduleEntryViewModel(SyncScheduleEntry model, ISyncScheduleService syncScheduleService, bool isPrimary, bool showWsusTarget, bool showConfigMgrTarget, bool showIntuneTarget)
            : this(model, syncScheduleService, isPrimary, showWsusTarget, showConfigMgrTarget, showIntuneTarget, null, false)
        {
        }

        /// <summary>
        /// A null model is loaded as a fresh SyncScheduleEntry with a new Guid. Id is assigned
        /// before Load because the conflict helpers compare against it.
        /// </summary>
        public SyncScheduleEntryViewModel(SyncScheduleEntry model, ISyncScheduleService syncScheduleService, bool isPrimary, bool showWsusTarget, bool showConfigMgrTarget, bool showIntuneTarget, IEnumerable<Tenant> configuredTenants, bool isMspLicense)
        {
            _syncScheduleService = syncScheduleService;
            IsPrimary = isPrimary;
            ShowWsusTarget = showWsusTarget;
            ShowConfigMgrTarget = showConfigMgrTarget;
            ShowIntuneTarget = showIntuneTarget;
            IsMspLicense = isMspLicense;
            // The Id is fixed for the life of this object and is copied unchanged into every
            // ToModel result.
            Id = model?.Id ?? Guid.NewGuid();
            Load(model ?? new SyncScheduleEntry(), configuredTenants);
        }

        public Guid Id { get; }
        public bool IsPrimary { get; }
        public bool ShowWsusTarget { get; }
        public bool ShowConfigMgrTarget { get; }
        public bool ShowIntuneTarget { get; }
        public bool IsMspLicense { get; }
        public SyncScheduleModelWrapper Recurrence { get; private set; }

        public bool ShowTenantPicker
        {
            // TenantOptions is filled once in Load, so after construction only the two Intune
            // toggles can flip this value; their setters raise the change.
            get { return IsMspLicense && ShowIntuneTarget && (IntuneAppsSelected || IntuneUpdatesSelected) && TenantOptions.Count > 0; }
        }

        public ICollectionView TenantView { get; private set; }
        public ICommand SelectAllTenantsCommand { get; private set; }
        public ICommand ClearTenantsCommand { get; private set; }

        public string TenantFilter
        {
            get { return _tenantFilter; }
            set
            {
                if (SetProperty(ref _tenantFilter, value))
                {
                    // Refresh re-runs MatchesTenantFilter over every option; the null check guards
                    // reads that happen before LoadTenantOptions has created the view.
                    TenantView?.Refresh();
                }
            }
        }

        public string TenantSelectionSummary
        {
            get
            {
                // Counts only visible options. Unknown saved ids are not included, so a selection
                // made only of such ids still reads "All enabled tenants". With 3 of 10 options
                // ticked the result is "3 of 10 tenants".
                var selectedCount = TenantOptions.Where(option => option.IsSelected).ToList();
                // An empty selection means no tenant restriction, which is why it reads as all
                // tenants rather than none.
                if (selectedCount.Count == 0) return "All enabled tenants";
                if (selectedCount.Count == 1) return selectedCount[0].Name;
                return $"{selectedCount.Count} of {TenantOptions.Count} tenants";
            }
        }

        /// <summary>
        /// The name change raises only the validation properties, because duplicate checking
        /// against other schedules is done outside through HasDuplicateName.
        /// </summary>
        public string Name { get => _name; set { if (SetProperty(ref _name, value)) RaiseValidationPropertiesChanged(); } }
        /// <summary>
        /// Both summaries start with an Enabled check, so toggling this changes their text even
        /// when nothing else changed.
        /// </summary>
        public bool Enabled { get => _enabled; set { if (SetProperty(ref _enabled, value)) { RaisePropertyChanged(nameof(ScheduleSummary)); RaisePropertyChanged(nameof(NextRunSummary)); } } }
        public bool WsusSelected { get => _wsusSelected; set { if (SetProperty(ref _wsusSelected, value)) RaiseScopePropertiesChanged(); } }
        public bool ConfigMgrSelected { get => _configMgrSelected; set { if (SetProperty(ref _configMgrSelected, value)) RaiseScopePropertiesChanged(); } }
        public bool IntuneAppsSelected { get => _intuneAppsSelected; set { if (SetProperty(ref _intuneAppsSelected, value)) { RaiseScopePropertiesChanged(); RaisePropertyChanged(nameof(ShowTenantPicker)); } } }
        public bool IntuneUpdatesSelected { get => _intuneUpdatesSelected; set { if (SetProperty(ref _intuneUpdatesSelected, value)) { RaiseScopePropertiesChanged(); RaisePropertyChanged(nameof(ShowTenantPicker)); } } }
        public bool PriorityOnly { get => _priorityOnly; set { if (SetProperty(ref _priorityOnly, value)) RaiseScopePropertiesChanged(); } }

        public ScheduleOverlapBehavior OverlapBehavior
        {
            get => _overlapBehavior;
            set { if (SetProperty(ref _overlapBehavior, value)) { RaisePropertyChanged(nameof(OverlapWait)); RaisePropertyChanged(nameof(OverlapSkip)); } }
        }

        /// <summary>
        /// These two properties act as a radio-button pair. A false assignment is ignored, so when
        /// the UI unchecks the other button the choice the user just made is not undone.
        /// </summary>
        public bool OverlapWait { get => OverlapBehavior == ScheduleOverlapBehavior.Wait; set { if (value) OverlapBehavior = ScheduleOverlapBehavior.Wait; } }
        public bool OverlapSkip { get => OverlapBehavior == ScheduleOverlapBehavior.Skip; set { if (value) OverlapBehavior = ScheduleOverlapBehavior.Skip; } }
        public bool HasDuplicateName { get => _hasDuplicateName; set { if (SetProperty(ref _hasDuplicateName, value)) RaiseValidationPropertiesChanged(); } }
        /// <summary>
        /// True in exactly the cases where ValidationMessage is non-empty, because both use the
        /// same four conditions.
        /// </summary>
        public bool HasValidationWarning => string.IsNullOrWhiteSpace(Name) || HasNameTooLong || HasDuplicateName || !HasTargetSelected;
        public bool HasTargetSelected => WsusSelected || ConfigMgrSelected || IntuneAppsSelected || IntuneUpdatesSelected;
        /// <summary>
        /// The 64 limit matches ClampName, so a name that triggers this warning is truncated rather
        /// than rejected if it is saved anyway.
        /// </summary>
        public bool HasNameTooLong => (Name?.Length ?? 0) > 64;

        public string ValidationMessage
        {
            get
            {
                // Order decides which single message appears when several rules fail. For example,
                // a blank name with no targets reports only "Name is required."
                if (string.IsNullOrWhiteSpace(Name)) return "Name is required.";
                if (HasNameTooLong) return $"Name must be {64} characters or less.";
                if (!HasTargetSelected) return "Select at least one target.";
                if (HasDuplicateName) return "Another schedule already uses this name.";
                return string.Empty;
            }
        }

        /// <summary>
        /// The names of the conflict-indicator properties. The editor uses these to redraw the
        /// badge after the committed run time changes, without widening recompute to every
        /// duration keystroke.
        /// </summary>
        public static bool IsConflictProperty(string propertyName)
        {
            // Comparison is ordinal and case-sensitive, as with any string array lookup through
            // Array.IndexOf.
            return Array.IndexOf(ConflictPropertyNames, propertyName) >= 0;
        }

        /// <summary>
        /// Every name here is raised by SetConflicts. A new conflict-derived property must be added
        /// to this list, or its binding will not refresh after a recompute.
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

        public bool HasConflict => _conflicts.Count > 0;

        /// <summary>
        /// Short read on the badge. A colliding schedule is never a save blocker, and wording
        /// that presents it as a problem makes operators self-censor real stacking. Overlapping
        /// windows are running until their runs finish, not conflicting.
        /// </summary>
        public string ConflictMessage
        {
            get
            {
                if (_conflicts.Count == 0) return string.Empty;
                // Names are deduplicated case-insensitively, so two conflicts with the same
                // schedule name it once. This text can therefore mention fewer schedules than
                // ConflictCount reports.
                var names = _conflicts.Select(OtherName).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                // Two names are joined directly; with three or more only the first is shown. For
                // example, names Nightly, Weekend and Patch give "Nightly and 2 more".
                string summary = names.Count <= 2
                    ? string.Join(" and ", names)
                    : $"{names[0]} and {names.Count - 1} more";
                return "Overlaps with " + summary + ". Overlapping runs will queue.";
            }
        }

        public string ConflictDetail
        {
            get
            {
                if (_conflicts.Count == 0) return string.Empty;
                // Lines follow the order the conflicts were supplied in, unlike ConflictRows,
                // which is sorted by first overlap. Resources use the long DescribeResource
                // wording here, not the short row labels.
                var lines = _conflicts.Select(c =>
                {
                    var resources = string.Join(", ", c.SharedResources.Select(DescribeResource));
                    return OtherName(c) + ": both use " + resources + ". First overlap " + c.FirstOverlapLocal.ToString("g", CultureInfo.CurrentCulture) + ".";
                });
                return string.Join(Environment.NewLine, lines)
                    + Environment.NewLine
                    + "The later run waits until the earlier one finishes. Change the time or scope to run them in parallel.";
            }
        }

        public void SetConflicts(IEnumerable<AlroRex.Scheduling.SyncScheduleConflict> conflicts)
        {
            // Clears the row lookup, the jump command and the parallel names, so rows get no
            // cadence or navigation and any previous parallel footnote disappears.
            SetConflicts(conflicts, null, null, null);
        }

        /// <summary>
        /// Applies the detector's pre-change snapshot. <paramref name="lookup"/> maps a
        /// colliding schedule's Id to its view model (null when it is no longer loaded), so each
        /// row can show the other schedule's cadence and offer to open it in the editor.
        /// <paramref name="goTo"/> is the jump command handed to each row. <paramref name="parallelNames"/> are the
        /// enabled schedules overlapping this one with no shared resource.
        /// </summary>
        public void SetConflicts(IEnumerable<AlroRex.Scheduling.SyncScheduleConflict> conflicts, Func<Guid, SyncScheduleEntryViewModel> lookup, Action<Guid> goTo, IEnumerable<string> parallelNames)
        {
            // Copied into a list so later changes to the caller's sequence cannot change what the
            // getters report; a null argument means no conflicts.
            _conflicts = (conflicts ?? Enumerable.Empty<AlroRex.Scheduling.SyncScheduleConflict>()).ToList();

            // Rows are rebuilt from scratch on every call, so the grid never shows a mix of old
            // and new results.
            ConflictRows.Clear();
            foreach (var conflict in _conflicts.OrderBy(c => c.FirstOverlapLocal))
            {
                // Whichever side is not this schedule is "the other". If this Id matches neither
                // side, side A is treated as the other.
                var otherId = conflict.ScheduleIdA == Id ? conflict.ScheduleIdB : conflict.ScheduleIdA;
                // This is the duration on the other schedule's side of the pair.
                var otherDuration = conflict.ScheduleIdA == Id ? conflict.ExpectedDurationMinutesB : conflict.ExpectedDurationMinutesA;
                // Without a lookup, or when the lookup returns null, the row falls back to the
                // name stored in the conflict and has no recurrence to show.
                var other = lookup == null ? null : lookup(otherId);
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

            // This is set before the notifications below so that HasParallelNeighbours and
            // ParallelSummary read the new names when bindings react.
            _parallelNames = (parallelNames ?? Enumerable.Empty<string>()).ToList();

            // Raising the notifications last means every binding sees a consistent pair of
            // _conflicts and ConflictRows.
            foreach (var name in ConflictPropertyNames)
            {
                RaisePropertyChanged(name);
            }
        }

        /// <summary>
        /// Counts rows, one per conflict record, so two records against the same schedule count as
        /// two.
        /// </summary>
        public int ConflictCount => ConflictRows.Count;

        public string ConflictCountText => ConflictCount == 1 ? "1 conflict" : $"{ConflictCount} conflicts";

        public string ConflictHeading => ConflictCount == 1
            ? "This schedule overlaps with 1 other schedule"
            : $"This schedule overlaps with {ConflictCount} other schedules";

        public bool HasParallelNeighbours => _parallelNames.Count > 0;

        /// <summary>
        /// The footnote under the conflict rows for schedules on other targets: these schedules
        /// do not conflict, so sparing a grid row apiece is not losing information. Names are
        /// quoted inline, capped so a tenant with twenty schedules still reads as one line.
        /// </summary>
        public string ParallelSummary
        {
            get
            {
                if (_parallelNames.Count == 0) return string.Empty;

                const int maxNamed = 3;
                // Up to three names are listed in full. With five names A to E the text is "A, B,
                // C and 2 more", and the count still says "5 schedules".
                var named = _parallelNames.Count <= maxNamed
                    ? string.Join(", ", _parallelNames)
                    : $"{string.Join(", ", _parallelNames.Take(maxNamed))} and {_parallelNames.Count - maxNamed} more";
                var count = _parallelNames.Count == 1 ? "1 schedule" : $"{_parallelNames.Count} schedules";
                return "Runs alongside " + count + " (" + named + "). They use different targets, so they run in parallel.";
            }
        }

        /// <summary>
        /// When the end is not after the start, only the start is shown. An end on the same
        /// calendar day adds just its time; an end on a later day adds its short weekday name
        /// before the time. All parts use the current culture's formats.
        /// </summary>
        private static string FormatOverlap(DateTime start, DateTime end)
        {
            var culture = CultureInfo.CurrentCulture;
            var date = start.ToString("ddd d MMM", culture);
            var time = start.ToString("t", culture);
            if (end <= start) return date + " " + time;
            var endText = end.Date == start.Date ? end.ToString("t", culture) : end.ToString("ddd", culture) + " " + end.ToString("t", culture);
            return date + " " + time + " - " + endText;
        }

        /// <summary>
        /// A conflict key as named on a row: the Intune all-tenants bucket, not a GUID nobody can
        /// match to anything in the UI.
        /// </summary>
        private string ShortResourceName(string key)
        {
            // The all-tenants key is tested first because it also starts with the Intune prefix
            // and would otherwise go through the tenant lookup below.
            if (AlroRex.Scheduling.SyncScheduleConflictDetector.IsIntuneAllTenantsKey(key)) return "Intune";
            if (string.Equals(key, "sup", StringComparison.OrdinalIgnoreCase)) return "SUP sync";
            if (string.Equals(key, "maintenance", StringComparison.OrdinalIgnoreCase)) return "Maintenance";

            // Reuses the long wording and strips the "Intune tenant " prefix, so a known tenant
            // shows only its display name. An unmatched tenant key comes back as plain "Intune",
            // and any other key is returned as is.
            var description = DescribeResource(key);
            const string prefix = "Intune tenant ";
            return description.StartsWith(prefix, StringComparison.Ordinal) ? description.Substring(prefix.Length) : description;
        }

        /// <summary>
        /// The other colliding schedule's name.
        /// </summary>
        private string OtherName(AlroRex.Scheduling.SyncScheduleConflict conflict)
        {
            // Uses the same side rule as SetConflicts: a name on side A that is not this
            // schedule's name is returned from side B only when this Id is on side A.
            return conflict.ScheduleIdA == Id ? conflict.ScheduleNameB : conflict.ScheduleNameA;
        }

        internal string DescribeResources(IEnumerable<string> keys)
        {
            // A null sequence produces an empty string rather than throwing.
            return string.Join(", ", (keys ?? Enumerable.Empty<string>()).Select(DescribeResource));
        }

        /// <summary>
        /// Known keys are matched case-insensitively. A null key falls through every check and is
        /// returned as null, and any other unrecognised key is returned unchanged.
        /// </summary>
        internal string DescribeResource(string key)
        {
            if (string.Equals(key, "wsus", StringComparison.OrdinalIgnoreCase)) return "WSUS";
            if (string.Equals(key, "cm", StringComparison.OrdinalIgnoreCase)) return "ConfigMgr";
            if (key != null && key.StartsWith("intune:", StringComparison.OrdinalIgnoreCase))
            {
                if (AlroRex.Scheduling.SyncScheduleConflictDetector.IsIntuneAllTenantsKey(key)) return "all Intune tenants";
                // The parse result is ignored. When no loaded tenant option matches the resulting
                // id, the wording falls back to plain "Intune".
                AlroRex.Scheduling.SyncScheduleConflictDetector.TryParseIntuneKey(key, out var _, out var tenantId);
                var tenant = TenantOptions.FirstOrDefault(option => string.Equals(option.Id, tenantId, StringComparison.OrdinalIgnoreCase));
                return tenant == null ? "Intune" : "Intune tenant " + tenant.Name;
            }
            if (string.Equals(key, "sup", StringComparison.OrdinalIgnoreCase)) return "the ConfigMgr SUP sync";
            if (string.Equals(key, "maintenance", StringComparison.OrdinalIgnoreCase)) return "maintenance";
            return key;
        }

        /// <summary>
        /// Reads the wrapper's own model, so the offset text depends on that model's AddOffsetDay
        /// flag, not on the value ToModel derives.
        /// </summary>
        public string ScheduleSummary => Enabled ? BuildScheduleSummary(Recurrence?.Model) : "Disabled";
        /// <summary>
        /// Builds a full model copy on each read, so it includes the trimmed tenant selection and
        /// any unknown saved tenant ids.
        /// </summary>
        public string ScopeSummary => BuildScopeSummary(ToModel().Scope);

        public string NextRunSummary
        {
            get
            {
                // The NoSchedule check covers a wrapper edited after Load, since Load itself never
                // leaves NoSchedule in place.
                if (!Enabled || Recurrence?.ScheduleType == SyncScheduleType.NoSchedule) return "Not scheduled";
                try
                {
                    // A null service makes the result null, which falls through to "Not
                    // scheduled"; any exception from the service becomes "Not available" so a
                    // binding read never throws.
                    var nextRunUtc = _syncScheduleService?.GetNextSyncDate(ToModel(), false);
                    return nextRunUtc?.ToString("g", CultureInfo.CurrentCulture) ?? "Not scheduled";
                }
                catch
                {
                    return "Not available";
                }
            }
        }

        public SyncScheduleEntry ToModel()
        {
            // Copies each recurrence field into a new SyncScheduleModel, so callers cannot change
            // the wrapper's model through the returned entry.
            var model = Recurrence?.Model ?? new SyncScheduleModel();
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
                    RunMissedSyncOnStartup = model.RunMissedSyncOnStartup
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
        /// Null and empty strings are returned unchanged; only names longer than 64 characters are
        /// shortened.
        /// </summary>
        internal static string ClampName(string name)
        {
            return string.IsNullOrEmpty(name) || name.Length <= 64 ? name : name.Substring(0, 64);
        }

        /// <summary>
        /// Combines the fields with the common multiply-by-31 scheme, starting from 17. Field order
        /// matters, and unchecked lets the multiplication wrap on overflow instead of throwing. It
        /// uses the untrimmed Name with its default case-sensitive hash, while tenant ids use a
        /// case-insensitive hash.
        /// </summary>
        public int GetScheduleHash()
        {
            unchecked
            {
                var hash = 17;
                hash = hash * 31 + Id.GetHashCode();
                hash = hash * 31 + (Name ?? string.Empty).GetHashCode();
                hash = hash * 31 + Enabled.GetHashCode();
                hash = hash * 31 + (Recurrence?.ScheduleType.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.HourlyInterval.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.ScheduleTime.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.ScheduleDay.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.ScheduleDate.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.ScheduleRank.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.OffsetDay.GetHashCode() ?? 0);
                hash = hash * 31 + (Recurrence?.RunMissedSyncOnStartup.GetHashCode() ?? 0);
                hash = hash * 31 + GetTargets().GetHashCode();
                hash = hash * 31 + PriorityOnly.GetHashCode();
                hash = hash * 31 + OverlapBehavior.GetHashCode();
                // Tenant ids are folded in the order GetSelectedTenantIds returns them, so the
                // same set in a different order gives a different hash.
                foreach (var id in GetSelectedTenantIds()) hash = hash * 31 + StringComparer.OrdinalIgnoreCase.GetHashCode(id);
                return hash;
            }
        }

        private void Load(SyncScheduleEntry model, IEnumerable<Tenant> configuredTenants)
        {
            _name = model.Name;
            _enabled = model.Enabled;
            // When the recurrence is present, it is the caller's object itself and not a copy, so
            // the type change below is visible through the passed model.
            var recurrence = model.Recurrence ?? new SyncScheduleModel();
            // A NoSchedule entry is shown as a disabled daily schedule. ScheduleSummary then reads
            // "Disabled" and NextRunSummary reads "Not scheduled".
            if (recurrence.ScheduleType == SyncScheduleType.NoSchedule)
            {
                recurrence.ScheduleType = SyncScheduleType.Daily;
                _enabled = false;
            }
            Recurrence = new SyncScheduleModelWrapper(recurrence);
            // Any change on the wrapper refreshes both summaries, since both read the recurrence.
            Recurrence.PropertyChanged += (s, e) => { RaisePropertyChanged(nameof(ScheduleSummary)); RaisePropertyChanged(nameof(NextRunSummary)); };
            // A missing scope is treated as every target, and BuildScopeSummary applies the same
            // default.
            var targets = model.Scope?.Targets ?? (PublishTargets.Wsus | PublishTargets.ConfigMgr | PublishTargets.Intune);
            // Backing fields are set directly, so no change notifications fire while the object is
            // still being built.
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
            // Saved ids are trimmed, stripped of blanks and matched case-insensitively, so an
            // upper-case stored Guid still matches the lower-case text from Guid.ToString.
            var selected = new HashSet<string>((selectedIds ?? Enumerable.Empty<string>()).Where(id => !string.IsNullOrWhiteSpace(id)).Select(id => id.Trim()), StringComparer.OrdinalIgnoreCase);
            // Null tenants and tenants with an empty Id are skipped and never appear as options.
            foreach (var tenant in (configuredTenants ?? Enumerable.Empty<Tenant>()).Where(tenant => tenant != null && tenant.Id != Guid.Empty))
            {
                var id = tenant.Id.ToString();
                // Remove returns whether the id was selected and also takes it out of the set.
                // Whatever remains after the loop is the set of saved ids with no configured
                // tenant.
                var option = new ScheduleTenantOption(id, GetTenantDisplayName(tenant), selected.Remove(id), OnTenantSelectionChanged);
                TenantOptions.Add(option);
            }
            _unknownTenantIds = selected.ToList();
            // The view wraps the same collection, so the filter and the two commands act on the
            // live options.
            TenantView = new ListCollectionView(TenantOptions) { Filter = MatchesTenantFilter };
            SelectAllTenantsCommand = new DelegateCommand(() => SetVisibleTenantsSelected(true));
            ClearTenantsCommand = new DelegateCommand(() => SetVisibleTenantsSelected(false));
        }

        private bool MatchesTenantFilter(object item)
        {
            if (string.IsNullOrWhiteSpace(_tenantFilter)) return true;
            // Options with a null name never match a non-blank filter.
            return item is ScheduleTenantOption tenant && tenant.Name?.IndexOf(_tenantFilter.Trim(), StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private void SetVisibleTenantsSelected(bool isSelected)
        {
            // Acts only on options that pass the current filter. The list is copied before any
            // selection changes, so hidden tenants keep their state.
            foreach (ScheduleTenantOption tenant in TenantView.Cast<ScheduleTenantOption>().ToList()) tenant.IsSelected = isSelected;
        }

        private void OnTenantSelectionChanged()
        {
            // Passed to every option as its change callback. ScopeSummary shows the tenant count,
            // which is why the scope properties are raised too.
            RaisePropertyChanged(nameof(TenantSelectionSummary));
            RaiseScopePropertiesChanged();
        }

        private List<string> GetSelectedTenantIds()
        {
            // Ticked options come first, in option order, followed by unknown saved ids, with
            // duplicates removed case-insensitively.
            return TenantOptions.Where(option => option.IsSelected).Select(option => option.Id).Concat(_unknownTenantIds).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        private static string GetTenantDisplayName(Tenant tenant)
        {
            // Fallback order: organization name, then the authentication friendly name, then the
            // Entra tenant Guid, and finally the tenant's own Id.
            if (!string.IsNullOrWhiteSpace(tenant.OrganizationName)) return tenant.OrganizationName;
            var friendlyName = tenant.AuthenticationSettings?.FriendlyName;
            if (!string.IsNullOrWhiteSpace(friendlyName)) return friendlyName;
            return tenant.EntraTenantId != Guid.Empty ? tenant.EntraTenantId.ToString() : tenant.Id.ToString();
        }

        private PublishTargets GetTargets()
        {
            // Returns None when no box is ticked, which is also the case HasTargetSelected reports
            // as invalid.
            var targets = PublishTargets.None;
            if (WsusSelected) targets |= PublishTargets.Wsus;
            if (ConfigMgrSelected) targets |= PublishTargets.ConfigMgr;
            if (IntuneAppsSelected) targets |= PublishTargets.IntuneApps;
            if (IntuneUpdatesSelected) targets |= PublishTargets.IntuneUpdates;
            return targets;
        }

        private void RaiseScopePropertiesChanged()
        {
            RaisePropertyChanged(nameof(ScopeSummary));
            RaisePropertyChanged(nameof(HasTargetSelected));
            // NextRunSummary is included because the schedule service receives the scope through
            // ToModel.
            RaisePropertyChanged(nameof(NextRunSummary));
            RaiseValidationPropertiesChanged();
        }

        private void RaiseValidationPropertiesChanged()
        {
            RaisePropertyChanged(nameof(HasValidationWarning));
            RaisePropertyChanged(nameof(ValidationMessage));
        }

        private static string BuildScheduleSummary(SyncScheduleModel model)
        {
            // A null model reads "Never", while the public summary shows "Disabled" before it ever
            // gets here.
            if (model == null || model.ScheduleType == SyncScheduleType.NoSchedule) return "Never";
            if (model.ScheduleType == SyncScheduleType.Hourly) return $"Every {model.HourlyInterval} hours";
            if (model.ScheduleType == SyncScheduleType.Daily) return $"Daily at {model.ScheduleTime:t}";
            if (model.ScheduleType == SyncScheduleType.Weekly) return $"Weekly on {model.ScheduleDay} at {model.ScheduleTime:t}";
            if (model.ScheduleType == SyncScheduleType.Monthly) return $"Monthly on day {model.ScheduleDate} at {model.ScheduleTime:t}";
            if (model.ScheduleType == SyncScheduleType.DayOfWeek)
            {
                var ranks = new[] { "First", "Second", "Third", "Fourth", "Last" };
                // Rank indexes the five labels; any value outside 0 to 4 is shown as "First".
                var rank = model.ScheduleRank >= 0 && model.ScheduleRank < ranks.Length ? ranks[model.ScheduleRank] : "First";
                // The offset is shown only when the flag is set and the offset is positive. For
                // example, rank 1, Tuesday and offset 2 give "Second Tuesday of the month +2 days
                // at …", and an offset of 1 gives "+1 day".
                var offset = model.AddOffsetDay && model.OffsetDay > 0 ? $" +{model.OffsetDay} day{(model.OffsetDay == 1 ? string.Empty : "s")}" : string.Empty;
                return $"{rank} {model.ScheduleDay} of the month{offset} at {model.ScheduleTime:t}";
            }
            if (model.ScheduleType == SyncScheduleType.LastDayOfWeek) return $"Last {model.ScheduleDay} of the month at {model.ScheduleTime:t}";
            if (model.ScheduleType == SyncScheduleType.LastDayOfMonth) return $"Last day of the month at {model.ScheduleTime:t}";
            // Any type not listed above falls back to its enum name followed by the time.
            return $"{model.ScheduleType} at {model.ScheduleTime:t}";
        }

        internal static string BuildScopeSummary(SyncScope scope)
        {
            var labels = new List<string>();
            var targets = scope?.Targets ?? (PublishTargets.Wsus | PublishTargets.ConfigMgr | PublishTargets.Intune);
            if (targets.HasFlag(PublishTargets.Wsus)) labels.Add("WSUS");
            if (targets.HasFlag(PublishTargets.ConfigMgr)) labels.Add("ConfigMgr");
            // Only one Intune label is added. The combined Intune flag is tested before the
            // separate apps and updates flags.
            if (targets.HasFlag(PublishTargets.Intune)) labels.Add("Intune");
            else if (targets.HasFlag(PublishTargets.IntuneApps)) labels.Add("Intune Apps");
            else if (targets.HasFlag(PublishTargets.IntuneUpdates)) labels.Add("Intune Updates");
            // Counts only the ids stored in the scope, including unknown saved ids when the scope
            // comes from ToModel.
            if (scope?.IntuneTenantIds?.Count > 0) labels.Add(scope.IntuneTenantIds.Count == 1 ? "1 tenant" : $"{scope.IntuneTenantIds.Count} tenants");
            if (scope?.PriorityOnly == true) labels.Add("Priority only");
            return labels.Count == 0 ? "No targets" : string.Join(", ", labels);
        }
    }
}
