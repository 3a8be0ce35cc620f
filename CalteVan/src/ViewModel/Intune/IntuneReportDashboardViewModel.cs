/*
 * Filters a fixed list of Win32 LoB application wrappers and turns the matching items into
 * dashboard figures: KPI counts, three pie charts and a weekly timeline. Every filter setter that
 * reports a change calls ApplyFilters. ApplyFilters rebuilds the shared filtered list and then
 * runs ComputeKpis, ComputePieCharts and ComputeTimeline, which read only that list. The source
 * list and the publisher dropdown are fixed at construction. LoadAsync only clears the loading
 * state, because the constructor has already done all the work.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Media;
using CalteVan.UIResources;
using CalteVan.Wrapper.Intune;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>
    /// ViewModel for the Intune Report Dashboard — displays aggregated KPI cards,
    /// installation/assignment pie charts, and a weekly modification timeline
    /// across all loaded Win32 LoB applications.
    /// </summary>
    public class IntuneReportDashboardViewModel : ViewModelBase
    {
        // Colors for pie chart slices
        private static readonly Brush InstalledBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0x4C, 0xAF, 0x50));
        /// <summary>
        /// Each install status keeps one brush, shared by the device and user charts, so a status
        /// has the same fill in both.
        /// </summary>
        private static readonly Brush PendingBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xFF, 0xC1, 0x07));
        private static readonly Brush FailedBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xF4, 0x43, 0x36));
        private static readonly Brush NaBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0x9E, 0x9E, 0x9E));
        private static readonly Brush NotInstalledBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0x21, 0x96, 0xF3));

        // Assignment chart colors
        private static readonly Brush AssignedBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0x4C, 0xAF, 0x50));
        /// <summary>
        /// Used only by the Unassigned slice of the assignment chart.
        /// </summary>
        private static readonly Brush UnassignedBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xFF, 0x98, 0x00));

        /// <summary>
        /// Set once in the constructor and never replaced; a null argument becomes an empty list,
        /// so the queries below never see null.
        /// </summary>
        private readonly List<Win32LoBAppWrapper> _allApplications;
        /// <summary>
        /// Result of the latest ApplyFilters run; every Compute method reads it, so it must be
        /// rebuilt before they run.
        /// </summary>
        private List<Win32LoBAppWrapper> _filteredApplications;
        // ── Filter state ──────────────────────────────────────────────

        private string _nameFilter = string.Empty;
        public override string FeatureUsageKey => "IntuneReportDashboard";
        /// <summary>
        /// "All" is the no-restriction value; ApplyFilters tests only "Applications" and "Updates",
        /// so any other value passes every item.
        /// </summary>
        private string _selectedClassification = "All";
        /// <summary>
        /// "All" disables the publisher filter; any other value must equal an item's Publisher
        /// exactly, case included.
        /// </summary>
        private string _selectedPublisher = "All";
        /// <summary>
        /// Null means no lower bound; otherwise the full timestamp is compared, time of day
        /// included.
        /// </summary>
        private DateTime? _modifiedFrom;
        /// <summary>
        /// Null means no upper bound; ApplyFilters uses only its date part.
        /// </summary>
        private DateTime? _modifiedTo;

        // ── KPI metrics ───────────────────────────────────────────────

        private int _totalApplications;
        private int _totalUpdates;
        private int _totalPublishers;
        /// <summary>
        /// Installed and pending totals cover update items only, unlike the pie charts, which sum
        /// every filtered item.
        /// </summary>
        private int _totalPatchesInstalled;
        private int _totalPatchesPending;
        private int _totalAssignedPatches;
        private int _totalUnassignedPatches;

        // ── Pie chart data ────────────────────────────────────────────

        private ObservableCollection<PieSlice> _deviceInstallSlices = new ObservableCollection<PieSlice>();
        /// <summary>
        /// Starting with empty collections keeps bindings non-null until the constructor's
        /// ApplyFilters call replaces them.
        /// </summary>
        private ObservableCollection<PieSlice> _userInstallSlices = new ObservableCollection<PieSlice>();
        private ObservableCollection<PieSlice> _assignmentSlices = new ObservableCollection<PieSlice>();

        // ── Timeline ──────────────────────────────────────────────────

        private ObservableCollection<TimelineEntry> _timelineEntries = new ObservableCollection<TimelineEntry>();

        // ── Dropdown options ──────────────────────────────────────────

        public List<string> ClassificationOptions { get; }
        /// <summary>
        /// Built once from the full list, so the options do not shrink when other filters narrow
        /// the results.
        /// </summary>
        public List<string> PublisherOptions { get; private set; }

        // ── Commands ──────────────────────────────────────────────────

        public ICommand CloseCommand { get; }
        /// <summary>
        /// Resets each filter through its property setter.
        /// </summary>
        public ICommand ClearFiltersCommand { get; }

        // ─────────────────────────────────────────────────────────────
        // Constructor
        // ─────────────────────────────────────────────────────────────

        public IntuneReportDashboardViewModel(List<Win32LoBAppWrapper> applications, string tenantDisplayName) : base(null)
        {
            _allApplications = applications ?? new List<Win32LoBAppWrapper>();
            TenantDisplayName = tenantDisplayName;

            // Initialise filter dropdown options
            ClassificationOptions = new List<string> { "All", "Applications", "Updates" };
            // Must follow the assignment of _allApplications, since it reads the full list.
            UpdatePublisherOptions();

            // Commands
            CloseCommand = new DelegateCommand(() =>
            {
                // Closing only reports a false dialog result; nothing is returned from the
                // dashboard.
                DialogResult = false;
            });

            ClearFiltersCommand = new DelegateCommand(ClearFilters);

            // Initial data load
            ApplyFilters();
        }

        // ─────────────────────────────────────────────────────────────
        // Public properties
        // ─────────────────────────────────────────────────────────────

        public string TenantDisplayName { get; }

        public string NameFilter
        {
            get => _nameFilter;
            // Recomputes only when SetProperty reports a change; each changed keystroke reruns the
            // filter and all three Compute steps.
            set { if (SetProperty(ref _nameFilter, value)) ApplyFilters(); }
        }

        public string SelectedClassification
        {
            get => _selectedClassification;
            set { if (SetProperty(ref _selectedClassification, value)) ApplyFilters(); }
        }

        public string SelectedPublisher
        {
            get => _selectedPublisher;
            set { if (SetProperty(ref _selectedPublisher, value)) ApplyFilters(); }
        }

        public DateTime? ModifiedFrom
        {
            get => _modifiedFrom;
            set { if (SetProperty(ref _modifiedFrom, value)) ApplyFilters(); }
        }

        public DateTime? ModifiedTo
        {
            get => _modifiedTo;
            set { if (SetProperty(ref _modifiedTo, value)) ApplyFilters(); }
        }

        // ── KPI properties ────────────────────────────────────────────

        public int TotalApplications
        {
            get => _totalApplications;
            // KPI setters are private; only ComputeKpis writes them.
            private set => SetProperty(ref _totalApplications, value);
        }

        public int TotalUpdates
        {
            get => _totalUpdates;
            private set => SetProperty(ref _totalUpdates, value);
        }

        public int TotalPublishers
        {
            get => _totalPublishers;
            private set => SetProperty(ref _totalPublishers, value);
        }

        public int TotalPatchesInstalled
        {
            get => _totalPatchesInstalled;
            private set => SetProperty(ref _totalPatchesInstalled, value);
        }

        public int TotalPatchesPending
        {
            get => _totalPatchesPending;
            private set => SetProperty(ref _totalPatchesPending, value);
        }

        public int TotalAssignedPatches
        {
            get => _totalAssignedPatches;
            private set => SetProperty(ref _totalAssignedPatches, value);
        }

        public int TotalUnassignedPatches
        {
            get => _totalUnassignedPatches;
            private set => SetProperty(ref _totalUnassignedPatches, value);
        }

        // ── Pie chart properties ──────────────────────────────────────

        public ObservableCollection<PieSlice> DeviceInstallSlices
        {
            get => _deviceInstallSlices;
            // The whole collection is replaced rather than cleared, so the setter raises a change
            // and bound charts pick up the new instance.
            private set => SetProperty(ref _deviceInstallSlices, value);
        }

        public ObservableCollection<PieSlice> UserInstallSlices
        {
            get => _userInstallSlices;
            private set => SetProperty(ref _userInstallSlices, value);
        }

        public ObservableCollection<PieSlice> AssignmentSlices
        {
            get => _assignmentSlices;
            private set => SetProperty(ref _assignmentSlices, value);
        }

        // ── Timeline properties ───────────────────────────────────────

        public ObservableCollection<TimelineEntry> TimelineEntries
        {
            get => _timelineEntries;
            private set => SetProperty(ref _timelineEntries, value);
        }

        // ─────────────────────────────────────────────────────────────
        // Load
        // ─────────────────────────────────────────────────────────────

        public override Task LoadAsync()
        {
            // All data is already loaded in constructor — just finish loading state.
            IsLoading = false;
            // There is nothing to await, so an already completed task is returned.
            return Task.CompletedTask;
        }

        // ─────────────────────────────────────────────────────────────
        // Filter logic
        // ─────────────────────────────────────────────────────────────

        private void ApplyFilters()
        {
            // An item is kept only if it passes every check; the first failing check excludes it,
            // and the checks read the current property values.
            _filteredApplications = _allApplications.Where(app =>
            {
                // Name filter
                if (!string.IsNullOrWhiteSpace(NameFilter))
                {
                    // A case-insensitive substring match, so "app" matches "MyApp"; a null
                    // DisplayName counts as empty and drops out whenever a non-blank filter is
                    // set.
                    if ((app.DisplayName ?? string.Empty).IndexOf(NameFilter, StringComparison.OrdinalIgnoreCase) < 0)
                        return false;
                }

                // Classification filter — Patch maps to IsUpdate
                if (SelectedClassification == "Applications" && app.IsUpdate) return false;
                // With "All", neither line applies, so applications and updates both remain.
                if (SelectedClassification == "Updates" && !app.IsUpdate) return false;

                // Publisher filter
                if (SelectedPublisher != "All" && app.Publisher != SelectedPublisher) return false;

                // Date range filter
                if (ModifiedFrom.HasValue && app.LastModifiedDateTime < ModifiedFrom.Value)
                    return false;
                // The bound is midnight at the start of the day after ModifiedTo, so a ModifiedTo
                // set at 14:00 still keeps an item modified at 23:30 that day.
                if (ModifiedTo.HasValue && app.LastModifiedDateTime > ModifiedTo.Value.Date.AddDays(1))
                    return false;

                return true;
            }).ToList();

            // These three calls share no state except the filtered list, so their order among
            // themselves does not matter.
            ComputeKpis();
            ComputePieCharts();
            ComputeTimeline();
        }

        // ─────────────────────────────────────────────────────────────
        // KPI computation
        // ─────────────────────────────────────────────────────────────

        private void ComputeKpis()
        {
            // IsUpdate splits items: updates count as patches and the rest as applications.
            var patches = _filteredApplications.Where(a => a.IsUpdate).ToList();
            var apps = _filteredApplications.Where(a => !a.IsUpdate).ToList();

            TotalApplications = apps.Count;
            TotalUpdates = patches.Count;

            // Counted across both kinds; null or empty names are skipped, and "Acme" and "ACME"
            // count once.
            TotalPublishers = _filteredApplications
                .Select(a => a.Publisher)
                .Where(p => !string.IsNullOrEmpty(p))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .Count();

            // Counts arrive as strings; SafeParseInt turns missing, "n/a" or non-numeric values
            // into 0, so they add nothing.
            TotalPatchesInstalled = patches.Sum(a => SafeParseInt(a.InstalledDeviceCount));
            TotalPatchesPending = patches.Sum(a => SafeParseInt(a.PendingInstallDeviceCount));

            // Each update lands in exactly one of these two counts, so together they equal
            // TotalUpdates.
            TotalAssignedPatches = patches.Count(a => a.IsAssigned);
            TotalUnassignedPatches = patches.Count(a => !a.IsAssigned);
        }

        // ─────────────────────────────────────────────────────────────
        // Pie chart computation
        // ─────────────────────────────────────────────────────────────

        private void ComputePieCharts()
        {
            // There are always five slices in a fixed order, even when a value is 0, and each
            // slice sums applications and updates alike.
            DeviceInstallSlices = new ObservableCollection<PieSlice>(new[]
            {
                new PieSlice { Label = "Installed",      Value = _filteredApplications.Sum(a => SafeParseInt(a.InstalledDeviceCount)),      Fill = InstalledBrush },
                new PieSlice { Label = "Pending",        Value = _filteredApplications.Sum(a => SafeParseInt(a.PendingInstallDeviceCount)), Fill = PendingBrush   },
                new PieSlice { Label = "Failed",         Value = _filteredApplications.Sum(a => SafeParseInt(a.FailedDeviceCount)),         Fill = FailedBrush    },
                new PieSlice { Label = "N/A",            Value = _filteredApplications.Sum(a => SafeParseInt(a.NotApplicableDeviceCount)),  Fill = NaBrush        },
                new PieSlice { Label = "Not Installed",  Value = _filteredApplications.Sum(a => SafeParseInt(a.NotInstalledDeviceCount)),   Fill = NotInstalledBrush }
            });

            // Uses the same five statuses and brushes as the device chart, taken from the per-user
            // count fields.
            UserInstallSlices = new ObservableCollection<PieSlice>(new[]
            {
                new PieSlice { Label = "Installed",      Value = _filteredApplications.Sum(a => SafeParseInt(a.InstalledUserCount)),      Fill = InstalledBrush },
                new PieSlice { Label = "Pending",        Value = _filteredApplications.Sum(a => SafeParseInt(a.PendingInstallUserCount)), Fill = PendingBrush   },
                new PieSlice { Label = "Failed",         Value = _filteredApplications.Sum(a => SafeParseInt(a.FailedUserCount)),         Fill = FailedBrush    },
                new PieSlice { Label = "N/A",            Value = _filteredApplications.Sum(a => SafeParseInt(a.NotApplicableUserCount)),  Fill = NaBrush        },
                new PieSlice { Label = "Not Installed",  Value = _filteredApplications.Sum(a => SafeParseInt(a.NotInstalledUserCount)),   Fill = NotInstalledBrush }
            });

            // Counts every filtered item, not only updates, so assigned plus unassigned equals the
            // filtered count.
            var assigned = _filteredApplications.Count(a => a.IsAssigned);
            var unassigned = _filteredApplications.Count(a => !a.IsAssigned);
            AssignmentSlices = new ObservableCollection<PieSlice>(new[]
            {
                new PieSlice { Label = "Assigned",   Value = assigned,   Fill = AssignedBrush   },
                new PieSlice { Label = "Unassigned", Value = unassigned, Fill = UnassignedBrush }
            });
        }

        // ─────────────────────────────────────────────────────────────
        // Timeline computation
        // ─────────────────────────────────────────────────────────────

        private void ComputeTimeline()
        {
            // Groups items by the Monday that starts their week and keeps the 12 most recent
            // weeks, newest first. Weeks with no items get no entry. Items whose
            // LastModifiedDateTime is DateTime.MinValue are left out.
            var rows = _filteredApplications
                .Where(a => a.LastModifiedDateTime > DateTime.MinValue)
                .GroupBy(a =>
                {
                    var dt = a.LastModifiedDateTime;
                    // Shifts DayOfWeek so Monday is 0 and Sunday is 6: Wednesday (3) gives 2, and
                    // Sunday (0) gives (0-1+7)%7 = 6.
                    int dowIndex = ((int)dt.DayOfWeek - 1 + 7) % 7;
                    // Date drops the time, and stepping back dowIndex days reaches that week's
                    // Monday; a Wednesday item keys to the Monday two days earlier.
                    return dt.Date.AddDays(-dowIndex);
                })
                .OrderByDescending(g => g.Key)
                .Take(12);

            // The label runs from the Monday key to the Sunday six days later, each shown as a
            // month abbreviation and a day.
            var entries = rows.Select(g => new TimelineEntry
            {
                Period = $"{g.Key:MMM d} – {g.Key.AddDays(6):MMM d}",
                Count = g.Count()
            }).ToList();

            // The fallback 1 applies only when there are no entries; otherwise every group holds
            // at least one item, so maxCount is at least 1.
            var maxCount = entries.Any() ? entries.Max(e => e.Count) : 1;
            foreach (var entry in entries)
            {
                // Bars scale linearly so the busiest week reaches 300; for example, counts 4 and 1
                // with a maximum of 4 give widths of 300 and 75.
                entry.BarWidth = maxCount > 0 ? ((double)entry.Count / maxCount) * 300.0 : 0;
            }

            TimelineEntries = new ObservableCollection<TimelineEntry>(entries);
        }

        // ─────────────────────────────────────────────────────────────
        // Helpers
        // ─────────────────────────────────────────────────────────────

        private void ClearFilters()
        {
            // Each assignment goes through its setter, so every filter that actually changes
            // triggers its own ApplyFilters run; the last run reflects all the cleared values.
            NameFilter = string.Empty;
            SelectedClassification = "All";
            SelectedPublisher = "All";
            ModifiedFrom = null;
            ModifiedTo = null;
        }

        /// <summary>
        /// Options are the distinct non-empty publishers of the full list, ignoring case, sorted
        /// with the default comparer and placed after a leading "All".
        /// </summary>
        private void UpdatePublisherOptions()
        {
            var distinctPublishers = _allApplications
                .Select(a => a.Publisher)
                .Where(p => !string.IsNullOrEmpty(p))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(p => p)
                .ToList();

            PublisherOptions = new List<string> { "All" };
            PublisherOptions.AddRange(distinctPublishers);
            // Raised by hand because the auto-property setter raises no change notification.
            RaisePropertyChanged(nameof(PublisherOptions));
        }

        /// <summary>
        /// Turns a count string into an int and maps any unusable value to 0, so one bad field does
        /// not stop the totals.
        /// </summary>
        private static int SafeParseInt(string value)
        {
            // Null, blank and the exact lowercase "n/a" return 0 without parsing.
            if (string.IsNullOrWhiteSpace(value) || value == "n/a") return 0;
            // TryParse handles everything else: "12" gives 12, while "abc" or a number beyond the
            // int range gives 0.
            return int.TryParse(value, out int result) ? result : 0;
        }
    }
}
