/*
 * Builds the choices for a dialog that picks which sync to run: a selective sync when flagged
 * products exist, a full sync, and one entry per schedule. The constructor assembles
 * PrimaryOptions and ScheduleOptions from a SyncRunOptionsDto, formats each relative time against
 * one captured timestamp, and selects the first primary option. The SelectedOption setter keeps
 * only the chosen option marked IsSelected, then raises the derived note properties and the Run
 * command's state. Run and Cancel set DialogResult to true or false. The brushes are frozen
 * statics shared by every instance.
 */
using AlroRex;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TordeNia;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using System.Windows.Media;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>View model for the view sync type picker.</summary>
    public class RunSyncPickerViewModel : ViewModelBase
    {
        public const string SelectiveName = "Selective sync";
        public const string FullName = "Full sync";

        /// <summary>
        /// Freezing makes these WPF brushes immutable, so one static instance can serve every
        /// dialog.
        /// </summary>
        internal static readonly Brush Gold = Freeze("#FFC700");
        internal static readonly Brush Azure = Freeze("#30E3FC");
        internal static readonly Brush Grey = Freeze("#858D97");
        internal static readonly Brush Running = Freeze("#1BBC9B");
        /// <summary>
        /// Indexed by colour group modulo the array length, so a group index of 5 wraps to 5 % 4 =
        /// 1, the second brush.
        /// </summary>
        internal static readonly Brush[] ScheduleColors = { Freeze("#5398FF"), Freeze("#A091FE"), Freeze("#1BBC9B"), Freeze("#F16141") };

        /// <summary>
        /// Captured once at construction. ShowInfoNote reads it and does not track later run
        /// changes.
        /// </summary>
        private readonly bool _anyRunActive;
        private readonly ISubFormFactory _subFormFactory;
        /// <summary>
        /// Null entries and blank names are removed, but duplicates are kept, and this full list is
        /// what the products dialog receives.
        /// </summary>
        private readonly List<SelectiveSyncDisplay> _flaggedProducts;
        private RunSyncPickerOptionViewModel _selectedOption;

        public RunSyncPickerViewModel(ILoggerFactory loggerFactory, SyncRunOptionsDto options, IList<SelectiveSyncDisplay> flaggedProducts, Func<DateTime> now = null, ISubFormFactory subFormFactory = null, IThemeService themeService = null) : base(loggerFactory)
        {
            // A null options object becomes an empty DTO, so the property reads below still work.
            options = options ?? new SyncRunOptionsDto();
            // One timestamp is taken so that all the Today, Yesterday and Tomorrow labels in the
            // dialog use the same reference. It defaults to DateTime.Now.
            DateTime timestamp = (now ?? (() => DateTime.Now))();

            _anyRunActive = options.AnyRunActive;
            _subFormFactory = subFormFactory;
            IsHighContrastTheme = themeService?.CurrentTheme == AppTheme.HighContrast;
            PrimaryOptions = new List<RunSyncPickerOptionViewModel>();
            _flaggedProducts = (flaggedProducts ?? new List<SelectiveSyncDisplay>()).Where(p => p != null && !string.IsNullOrWhiteSpace(p.ProductName)).ToList();

            // Names are trimmed and compared ignoring case, so "Widget" and " widget " count as
            // one product and the chip reads "1 product".
            List<string> distinctProductNames = _flaggedProducts.Select(p => p.ProductName.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            // The selective option is added only when at least one named product exists, and it
            // then comes first.
            if (distinctProductNames.Count > 0)
            {
                RunSyncPickerOptionViewModel selective = BuildSelective(distinctProductNames);
                selective.ProductCount = distinctProductNames.Count;
                selective.ShowProductsCommand = new DelegateCommand(ShowProducts);
                PrimaryOptions.Add(selective);
            }

            // The full option is always added, so PrimaryOptions has at least one entry, and the
            // selection at the end of the constructor relies on that.
            PrimaryOptions.Add(new RunSyncPickerOptionViewModel
            {
                Kind = RunSyncPickerKind.Full,
                Name = FullName,
                Sub = "Everything - all scopes, all tenants",
                MetaLine1Label = "Last ",
                MetaLine1Value = FormatWhen(options.LastFullIso, timestamp),
                MetaLine2Label = "Run Now / catch-up",
                ColorBrush = Azure
            });

            ScheduleOptions = BuildSchedules(options.Schedules, timestamp);

            SelectCommand = new DelegateCommand<RunSyncPickerOptionViewModel>(option =>
            {
                SelectedOption = option;
            });
            // Run stays disabled until an option is selected. The SelectedOption setter raises its
            // CanExecuteChanged.
            RunCommand = new DelegateCommand(() => DialogResult = true, () => SelectedOption != null);
            CancelCommand = new DelegateCommand(() => DialogResult = false);

            // The default is the selective option when present, otherwise the full one. Because
            // RunCommand already exists, its state refreshes here.
            SelectedOption = PrimaryOptions[0];
        }

        public List<RunSyncPickerOptionViewModel> PrimaryOptions { get; }
        public List<RunSyncPickerOptionViewModel> ScheduleOptions { get; }
        public bool HasSchedules => ScheduleOptions.Count > 0;

        public bool IsHighContrastTheme { get; }

        public ICommand SelectCommand { get; }
        public DelegateCommand RunCommand { get; }
        public ICommand CancelCommand { get; }

        public RunSyncPickerOptionViewModel SelectedOption
        {
            get => _selectedOption;
            set
            {
                // A null value and the option already selected are both ignored, so clicking the
                // current choice again raises nothing and the selection can never be cleared.
                if (value == null || ReferenceEquals(_selectedOption, value)) { return; }
                if (_selectedOption != null) { _selectedOption.IsSelected = false; }
                _selectedOption = value;
                _selectedOption.IsSelected = true;
                RaisePropertyChanged(nameof(SelectedOption));
                RaisePropertyChanged(nameof(SelectedName));
                RaisePropertyChanged(nameof(ShowConflictNote));
                RaisePropertyChanged(nameof(ShowRunningNote));
                RaisePropertyChanged(nameof(ShowInfoNote));
                RunCommand?.RaiseCanExecuteChanged();
            }
        }

        /// <summary>Name of the selected sync, for the Run label and notes.</summary>
        public string SelectedName => SelectedOption?.Name;

        /// <summary>
        /// A schedule with a conflict name shows the conflict note. The running note gives way to
        /// it, so at most one of the two is shown.
        /// </summary>
        public bool ShowConflictNote => SelectedOption?.Kind == RunSyncPickerKind.Schedule && !string.IsNullOrEmpty(SelectedOption.ConflictName);
        public bool ShowRunningNote => SelectedOption?.Kind == RunSyncPickerKind.Schedule && SelectedOption.IsRunning && !ShowConflictNote;

        /// <summary>
        /// Shown only for the selective or full option, when any run was active as the dialog
        /// opened.
        /// </summary>
        public bool ShowInfoNote => _anyRunActive && SelectedOption != null && SelectedOption.Kind != RunSyncPickerKind.Schedule;

        #region Formatting and ordering

        /// <summary>
        /// Formats an ISO timestamp relative to <paramref name="now"/>: "Today 14:20",
        /// "Yesterday 14:20", "Tomorrow 02:00", otherwise "dd MMM HH:mm". Times use
        /// invariant HH:mm throughout.
        /// </summary>
        internal static string FormatWhen(string iso, DateTime now)
        {
            // A blank or unparseable value gives "-". AssumeLocal treats a string without an
            // offset as local time.
            if (string.IsNullOrWhiteSpace(iso) || !DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out DateTime when))
            {
                return "-";
            }

            string time = when.ToString("HH:mm", CultureInfo.InvariantCulture);
            // The difference is in calendar days, not 24-hour spans. With now at 00:10, a time of
            // 23:50 on the previous day gives -1 and so "Yesterday 23:50". Other days use the
            // current culture's month name, for example "05 Mar 09:00" in an English culture.
            switch ((when.Date - now.Date).Days)
            {
                case 0: return "Today " + time;
                case -1: return "Yesterday " + time;
                case 1: return "Tomorrow " + time;
                default: return when.ToString("dd MMM", CultureInfo.CurrentCulture) + " " + time;
            }
        }

        /// <summary>
        /// "A and B" / "A, B and C" / "the same targets".
        /// </summary>
        internal static string JoinTargets(IList<string> targets)
        {
            // Blank names are dropped first. For example, ["A", "B", "C"] gives "A, B and C", and
            // ["A", " "] gives just "A".
            List<string> names = (targets ?? new List<string>()).Where(t => !string.IsNullOrWhiteSpace(t)).ToList();
            if (names.Count == 0) { return "the same targets"; }
            if (names.Count == 1) { return names[0]; }
            return string.Join(", ", names.Take(names.Count - 1)) + " and " + names[names.Count - 1];
        }
        #endregion

        #region Builders

        private static RunSyncPickerOptionViewModel BuildSelective(IList<string> names)
        {
            return new RunSyncPickerOptionViewModel
            {
                Kind = RunSyncPickerKind.Selective,
                Name = SelectiveName,
                Sub = "Only products flagged Publish Now. Flags clear after.",
                ChipText = names.Count == 1 ? "1 product" : names.Count.ToString(CultureInfo.InvariantCulture) + " products",
                ChipBrush = Gold,
                ChipBackground = Tint(Gold),
                ColorBrush = Gold
            };
        }

        private void ShowProducts()
        {
            // Does nothing without a factory or without flagged products.
            if (_subFormFactory == null || _flaggedProducts.Count == 0) { return; }
            _subFormFactory.CreateSelectiveSyncView(_flaggedProducts)?.ShowDialog();
        }

        private static List<RunSyncPickerOptionViewModel> BuildSchedules(IList<SyncRunScheduleOptionDto> schedules, DateTime now)
        {
            var all = (schedules ?? new List<SyncRunScheduleOptionDto>()).Where(s => s != null).ToList();
            // A schedule is active only if it is enabled and its type is not None.
            List<SyncRunScheduleOptionDto> active = all.Where(IsActive).ToList();

            // Colours are keyed to the same group as the blocks in the preview timeline,
            // so the swatch and the bar always match.
            var info = active.Select(s => new SyncTimelineScheduleInfo
            {
                Id = s.Id,
                Name = s.Name,
                ScopeText = SyncScheduleEntryViewModel.BuildScopeSummary(s.Scope),
                ScheduleType = s.ScheduleType
            }).ToList();
            // Maps each active schedule's Id to the colour-group number that ScheduleColors is
            // indexed by.
            Dictionary<Guid, int> colors = SyncTimelineBuilder.ColorMap(info);

            var result = new List<RunSyncPickerOptionViewModel>();
            foreach (SyncTimelineScheduleInfo scheduleInfo in SyncTimelineBuilder.OrderByGroup(info))
            {
                // The DTO is found again by Id so that the options are built in the group order
                // OrderByGroup returns.
                SyncRunScheduleOptionDto dto = active.First(s => s.Id == scheduleInfo.Id);
                result.Add(BuildSchedule(dto, scheduleInfo.ScopeText, ScheduleColors[colors[scheduleInfo.Id] % ScheduleColors.Length], false, now));
            }

            // An inactive schedule is shown rather than hidden, at the bottom in grey.
            foreach (SyncRunScheduleOptionDto dto in all.Where(s => !IsActive(s)))
            {
                // Inactive schedules keep their input order, in grey and dimmed, and their colour
                // is not taken from the map.
                result.Add(BuildSchedule(dto, SyncScheduleEntryViewModel.BuildScopeSummary(dto.Scope), Grey, true, now));
            }

            return result;
        }

        private static RunSyncPickerOptionViewModel BuildSchedule(SyncRunScheduleOptionDto dto, string scopeText, Brush color, bool dimmed, DateTime now)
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

            // Running takes precedence over Disabled, so a disabled schedule that is running shows
            // "Running". An enabled schedule that is not running gets no chip.
            if (dto.IsRunning)
            {
                option.ChipText = "Running";
                option.ChipBrush = Running;
                option.ChipBackground = Tint(Running);
            }
            else if (!dto.Enabled)
            {
                option.ChipText = "Disabled";
                option.ChipBrush = Grey;
                option.ChipBackground = Tint(Grey);
            }

            return option;
        }

        private static bool IsActive(SyncRunScheduleOptionDto dto)
        {
            return dto.Enabled && dto.ScheduleType != SyncRunScheduleType.None;
        }
        #endregion

        #region Brushes

        private static Brush Freeze(string hex)
        {
            // ColorConverter parses the hex string into a Color, and the brush is frozen before it
            // is shared.
            var brush = new SolidColorBrush((Color)ColorConverter.ConvertFromString(hex));
            brush.Freeze();
            return brush;
        }

        private static Brush Tint(Brush brush)
        {
            // The cast expects a SolidColorBrush, which is what Freeze returns. The copy keeps the
            // red, green and blue values with an alpha of 46 out of 255, giving a see-through
            // background behind the chip text.
            Color color = ((SolidColorBrush)brush).Color;
            var tinted = new SolidColorBrush(Color.FromArgb(46, color.R, color.G, color.B));
            tinted.Freeze();
            return tinted;
        }
        #endregion
    }
}
