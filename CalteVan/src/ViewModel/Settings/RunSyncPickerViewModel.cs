using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TordeNia;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;

namespace CalteVan.ViewModel.Settings
{
    public enum RunSyncPickerKind
    {
        Full,
        Selective,
        Schedule
    }

    // One selectable row in the run-sync picker. Carries both the data and the
    // pre-resolved brushes, so the row template stays logic-free.
    public class RunSyncPickerOptionViewModel : UIResources.BindableBase
    {
        private bool _isSelected;

        public int ProductCount { get; set; }
        public bool HasProducts => ProductCount > 0;
        public string ProductsLinkText => ProductCount == 1
            ? "Show product"
            : "Show all " + ProductCount.ToString(CultureInfo.InvariantCulture) + " products";
        public ICommand ShowProductsCommand { get; set; }

        public RunSyncPickerKind Kind { get; set; }
        public Guid? ScheduleId { get; set; }

        public string Name { get; set; }
        public string Sub { get; set; }

        // Last x / Next x (schedules) or Last x / Run Now (full sync) labels and values.
        public string MetaLine1Label { get; set; }
        public string MetaLine1Value { get; set; }
        public string MetaLine2Label { get; set; }
        public string MetaLine2Value { get; set; }

        // Live-state chip (product count, Running, or the disabled schedule pill).
        public string ChipText { get; set; }
        public Brush ChipBrush { get; set; }
        public Brush ChipBackground { get; set; }
        public bool HasChip => !string.IsNullOrEmpty(ChipText);

        // Disabled schedule: the chip states "Scheduled Sync Disabled".
        public bool IsDisabledSchedulePill { get; set; }

        public Brush ColorBrush { get; set; }
        public bool IsDimmed { get; set; }

        // Running states, for the running and conflict notes.
        public bool IsRunning { get; set; }
        public string ConflictName { get; set; }
        public string ConflictTargets { get; set; }

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }

    // Pre-run picker: lets the user choose which sync to run.
    public class RunSyncPickerViewModel : ViewModelBase
    {
        // Names of the two non-schedule run targets.
        public const string SelectiveName = "Selective sync";
        public const string FullName = "Full sync";
        private readonly bool _anyRunActive;
        private readonly ISubFormFactory _subFormFactory;
        private readonly List<SelectiveSyncDisplay> _flaggedProducts;
        private RunSyncPickerOptionViewModel _selectedOption;

        // Colors come from the theme resources, with the hex only as a fallback when
        // resources are unavailable.
        private static Brush Themed(string key, string fallbackHex) =>
            Application.Current?.TryFindResource(key) as SolidColorBrush ?? Freeze(fallbackHex);

        /// <summary>
        /// Selective and Running share the AccentBrush key, so they always show the same color.
        /// </summary>
        internal static Brush SelectiveBrush => Themed("AccentBrush", "#1BBC9B");
        internal static Brush Azure => Themed("InfoBrush", "#0490DA");
        internal static Brush Grey => Themed("SecondaryTextBrush", "#ABADCF");
        internal static Brush Running => Themed("AccentBrush", "#1BBC9B");
        internal static Brush ChipText => Themed("PrimaryTextBrush", "#FFFFFF");

        private static readonly string[] ScheduleColorKeys =
        {
            "AccentBrush", "SuccessBrush", "InfoBrush", "WarningBrush"
        };
        /// <summary>
        /// This array is indexed with ScheduleColorKeys.Length, so both arrays must stay the same
        /// length and in the same order.
        /// </summary>
        private static readonly string[] ScheduleColorFallbacks =
        {
            "#1BBC9B", "#50CD89", "#0490DA", "#FFC700"
        };

        // Schedule identity palette; the index wraps around the palette length.
        internal static Brush ScheduleColor(int index) =>
            Themed(ScheduleColorKeys[index % ScheduleColorKeys.Length],
                ScheduleColorFallbacks[index % ScheduleColorKeys.Length]);
        internal static int ScheduleColorCount => ScheduleColorKeys.Length;
        /// <summary>
        /// ConvertFromString throws on a malformed hex string. The brush is frozen so shared
        /// instances cannot be modified.
        /// </summary>
        private static Brush Freeze(string hex)
        {
            var brush = new SolidColorBrush((Color)ColorConverter.ConvertFromString(hex));
            brush.Freeze();
            return brush;
        }

        // A light wash of the row color, used as the chip background.
        private static Brush Tint(Brush brush)
        {
            // The cast requires a SolidColorBrush. Every caller passes a brush from Themed, which
            // only yields solid brushes. Alpha 0x2E is 46/255, about 18% opacity.
            var color = ((SolidColorBrush)brush).Color;
            var washed = new SolidColorBrush(Color.FromArgb(0x2E, color.R, color.G, color.B));
            washed.Freeze();
            return washed;
        }

        public RunSyncPickerViewModel(
            ILoggerFactory loggerFactory,
            SyncRunOptionsDto options,
            IList<SelectiveSyncDisplay> flaggedProducts,
            Func<DateTime> now = null,
            ISubFormFactory subFormFactory = null,
            IThemeService themeService = null)
            : base(loggerFactory)
        {
            options = options ?? new SyncRunOptionsDto();
            now = now ?? (() => DateTime.Now);
            // Time is read once, so every row's Today/Yesterday wording uses the same instant.
            var currentTime = now();
            // Captured at construction, so ShowInfoNote does not change while the dialog is open.
            _anyRunActive = options.AnyRunActive;
            _subFormFactory = subFormFactory;
            // High contrast has its own row template, so the live theme decides which to use.
            IsHighContrastTheme = themeService != null &&
                themeService.CurrentTheme == AppTheme.HighContrast;

            PrimaryOptions = new List<RunSyncPickerOptionViewModel>();

            // Selective sync: only products flagged "Publish Now", de-duplicated by name.
            _flaggedProducts =
                (flaggedProducts ?? new List<SelectiveSyncDisplay>())
                .Where(product => product != null && !string.IsNullOrWhiteSpace(product.ProductName))
                .ToList();
            // For example, "Alpha", "alpha " and "Beta" give 2 names for the chip count, while
            // _flaggedProducts still holds 3 entries.
            var selectiveNames = _flaggedProducts
                .Select(product => product.ProductName.Trim())
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            // The Selective row is added before Full, so when it exists it is at index 0 and
            // becomes the default selection.
            if (selectiveNames.Count > 0)
            {
                var selective = BuildSelective(selectiveNames);
                selective.ProductCount = selectiveNames.Count;
                selective.ShowProductsCommand = new DelegateCommand(ShowProducts);
                PrimaryOptions.Add(selective);
            }

            // Full sync: everything. With no flags left it becomes the only row,
            // pre-selected by the index-0 fallback below.
            PrimaryOptions.Add(new RunSyncPickerOptionViewModel
            {
                Kind = RunSyncPickerKind.Full,
                Name = FullName,
                Sub = "Everything - all scopes, all tenants",
                MetaLine1Label = "Last ",
                MetaLine1Value = FormatWhen(options.LastFullIso, currentTime),
                MetaLine2Label = "Run Now / catch-up",
                ColorBrush = Azure
            });

            ScheduleOptions = BuildSchedules(options.Schedules, currentTime);

            SelectCommand = new DelegateCommand<RunSyncPickerOptionViewModel>(
                option => SelectedOption = option);
            // Run is enabled only with a selection. The setter ignores null, so once set the
            // selection cannot be cleared.
            RunCommand = new DelegateCommand(
                () => { DialogResult = true; },
                () => SelectedOption != null);
            CancelCommand = new DelegateCommand(() => { DialogResult = false; });

            // Full sync is always added, so index 0 always exists. This runs after RunCommand is
            // created, so its CanExecute is refreshed.
            SelectedOption = PrimaryOptions[0];
        }

        // Full sync is always present and sorts last.
        public List<RunSyncPickerOptionViewModel> PrimaryOptions { get; }

        // Enabled schedules first, then disabled ones, then any other schedules, dimmed.
        public List<RunSyncPickerOptionViewModel> ScheduleOptions { get; }

        // The SCHEDULES header renders only when there is something under it.
        public bool HasSchedules => ScheduleOptions.Count > 0;

        // Live theme flavor for the row template.
        public bool IsHighContrastTheme { get; }

        public ICommand SelectCommand { get; }
        public DelegateCommand RunCommand { get; }
        public ICommand CancelCommand { get; }

        // Exactly one option is selected.
        public RunSyncPickerOptionViewModel SelectedOption
        {
            get => _selectedOption;
            set
            {
                // Re-selecting the current row is skipped to avoid redundant notifications. Null
                // is ignored so a selection always remains.
                if (value == null || _selectedOption == value) return;
                // The old row is cleared first so only one row ever has IsSelected true.
                if (_selectedOption != null) _selectedOption.IsSelected = false;
                _selectedOption = value;
                _selectedOption.IsSelected = true;
                RaisePropertyChanged(nameof(SelectedOption));
                RaisePropertyChanged(nameof(SelectedName));
                RaisePropertyChanged(nameof(ShowConflictNote));
                RaisePropertyChanged(nameof(ShowRunningNote));
                RaisePropertyChanged(nameof(ShowInfoNote));
                // Null-conditional because the setter may run before the commands are built.
                RunCommand?.RaiseCanExecuteChanged();
            }
        }

        // The name of the selected option.
        public string SelectedName => SelectedOption?.Name;

        // Selecting a schedule that conflicts with a running one gets an inline note.
        public bool ShowConflictNote =>
            SelectedOption?.Kind == RunSyncPickerKind.Schedule &&
            !string.IsNullOrEmpty(SelectedOption.ConflictName);

        // A running schedule that doesn't conflict gets the running note instead.
        public bool ShowRunningNote =>
            SelectedOption?.Kind == RunSyncPickerKind.Schedule &&
            SelectedOption.IsRunning &&
            !ShowConflictNote;

        // Full sync / Selective sync while another run is active.
        public bool ShowInfoNote =>
            _anyRunActive && SelectedOption != null &&
            SelectedOption.Kind != RunSyncPickerKind.Schedule;

        // Compact relative day phrasing.
        internal static string FormatWhen(string iso, DateTime now)
        {
            // A missing or unparsable value shows "-". Strings without a zone are read as local
            // time, matching DateTime.Now.
            if (string.IsNullOrWhiteSpace(iso) ||
                !DateTime.TryParse(iso, CultureInfo.InvariantCulture,
                    DateTimeStyles.AssumeLocal, out var when))
            {
                return "-";
            }

            var time = when.ToString("HH:mm", CultureInfo.InvariantCulture);
            // Only calendar dates are compared. For example, 23:50 yesterday seen at 00:10 today
            // gives -1, which is "Yesterday 23:50". Further out it shows the culture's day and
            // month, for example "05 Mar 14:30", with a 24-hour time.
            switch ((when.Date - now.Date).Days)
            {
                case 0: return "Today " + time;
                case -1: return "Yesterday " + time;
                case 1: return "Tomorrow " + time;
                default:
                    return when.ToString("dd MMM", CultureInfo.CurrentCulture) + " " + time;
            }
        }

        // "A", "A and B", or "A, B and C".
        internal static string JoinTargets(IList<string> targets)
        {
            // Blank names are dropped. For example, ["A", "", "B", "C"] gives "A, B and C", and no
            // names gives "the same targets".
            var names = (targets ?? new List<string>())
                .Where(t => !string.IsNullOrWhiteSpace(t)).ToList();
            if (names.Count == 0) return "the same targets";
            if (names.Count == 1) return names[0];
            return string.Join(", ", names.Take(names.Count - 1)) + " and " + names[names.Count - 1];
        }

        private static RunSyncPickerOptionViewModel BuildSelective(IList<string> names)
        {
            return new RunSyncPickerOptionViewModel
            {
                Kind = RunSyncPickerKind.Selective,
                Name = SelectiveName,
                Sub = "Only products flagged Publish Now. Flags clear after.",
                ChipText = names.Count == 1 ? "1 product" : names.Count.ToString(CultureInfo.InvariantCulture) + " products",
                ChipBrush = ChipText,
                ChipBackground = Tint(SelectiveBrush),
                ColorBrush = SelectiveBrush
            };
        }

        private void ShowProducts()
        {
            // With no factory or no flagged products this does nothing.
            if (_subFormFactory == null || _flaggedProducts.Count == 0) return;
            _subFormFactory.CreateSelectiveSyncView(_flaggedProducts)?.ShowDialog();
        }

        // Active group, then the disabled-but-scheduled group, each with identity colors;
        // any remaining schedules follow last, dimmed and neutral.
        private static List<RunSyncPickerOptionViewModel> BuildSchedules(
            IList<SyncRunScheduleOptionDto> schedules,
            DateTime now)
        {
            // Null schedules are dropped.
            var all = (schedules ?? new List<SyncRunScheduleOptionDto>()).Where(s => s != null).ToList();
            var active = all.Where(IsActive).ToList();
            var disabled = all.Where(IsDisabledButScheduled).ToList();
            // Active and disabled together cover every non-manual schedule, so the remainder is
            // the manual-only schedules. They get neutral grey and are dimmed.
            var remainder = all.Except(active).Except(disabled).ToList();

            var rows = new List<RunSyncPickerOptionViewModel>();
            // Each group gets its own color map, so an active and a disabled schedule can end up
            // with the same identity color.
            rows.AddRange(BuildColoredGroup(active, now, false));
            rows.AddRange(BuildColoredGroup(disabled, now, false));
            foreach (var dto in remainder)
                rows.Add(BuildSchedule(dto,
                    SyncScheduleEntryViewModel.BuildScopeSummary(dto.Scope), Grey, true, now));
            return rows;
        }

        // Identity colors follow the timeline's color map; rows render in the timeline's group order.
        private static List<RunSyncPickerOptionViewModel> BuildColoredGroup(
            List<SyncRunScheduleOptionDto> group,
            DateTime now,
            bool dimmed)
        {
            var infos = group.Select(s => new SyncTimelineScheduleInfo
            {
                Id = s.Id,
                Name = s.Name,
                ScopeText = SyncScheduleEntryViewModel.BuildScopeSummary(s.Scope),
                ScheduleType = s.ScheduleType
            }).ToList();
            var colorMap = SyncTimelineBuilder.ColorMap(infos);
            var rows = new List<RunSyncPickerOptionViewModel>();
            foreach (var info in SyncTimelineBuilder.OrderByGroup(infos))
            {
                // Info Ids come from this same group, so a match exists. If Ids are duplicated,
                // the first DTO wins.
                var dto = group.First(s => s.Id == info.Id);
                // The mapped index goes through ScheduleColor, so values past the palette size
                // wrap around.
                rows.Add(BuildSchedule(dto, info.ScopeText, ScheduleColor(colorMap[info.Id]),
                    dimmed, now));
            }
            return rows;
        }

        private static RunSyncPickerOptionViewModel BuildSchedule(
            SyncRunScheduleOptionDto dto,
            string scopeText,
            Brush color,
            bool dimmed,
            DateTime now)
        {
            var option = new RunSyncPickerOptionViewModel
            {
                Kind = RunSyncPickerKind.Schedule,
                ScheduleId = dto.Id,
                Name = string.IsNullOrWhiteSpace(dto.Name) ? "Unnamed schedule" : dto.Name,
                Sub = scopeText,
                MetaLine1Label = "Last ",
                MetaLine1Value = FormatWhen(dto.LastRunIso, now),
                MetaLine2Label = "Next ",
                MetaLine2Value = FormatWhen(dto.NextRunIso, now),
                ColorBrush = color,
                IsDimmed = dimmed,
                IsRunning = dto.IsRunning,
                ConflictName = dto.ConflictsWithRunningName,
                ConflictTargets = JoinTargets(dto.SharedTargets)
            };

            // Running takes precedence, so a running disabled schedule shows the Running chip
            // instead of the disabled pill.
            if (dto.IsRunning)
            {
                option.ChipText = "Running";
                option.ChipBrush = ChipText;
                option.ChipBackground = Tint(Running);
            }
            else if (!dto.Enabled)
            {
                option.ChipText = "Scheduled Sync Disabled";
                option.ChipBrush = ChipText;
                option.ChipBackground = Tint(Grey);
                option.IsDisabledSchedulePill = true;
            }
            return option;
        }

        // Enabled schedule that is not manual-only (Never: runs only when started by hand).
        private static bool IsActive(SyncRunScheduleOptionDto dto) =>
            dto.Enabled && dto.ScheduleType != PelbeFen.Enums.SyncScheduleType.Never;

        // Disabled schedule that is not manual-only.
        private static bool IsDisabledButScheduled(SyncRunScheduleOptionDto dto) =>
            !dto.Enabled && dto.ScheduleType != PelbeFen.Enums.SyncScheduleType.Never;
    }
}
