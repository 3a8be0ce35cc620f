using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using AlroRex.Factories;
using CalteVan.UIResources;

namespace CalteVan.ViewModel.Settings
{
    // Prompt shown when another user saved settings while this user has unsaved edits.
    // Lists the conflicting settings so the user can keep their own value or take the other one.
    // Nothing is saved here - OK just reports the per-conflict choices back to the caller.
    public class SettingsConflictViewModel : ViewModelBase
    {
        /// <summary>
        /// Null conflict or incoming lists become empty collections, so the dialog still opens with
        /// nothing to resolve.
        /// </summary>
        public SettingsConflictViewModel(string changedBy, IEnumerable<SettingsConflictItem> conflicts, IEnumerable<string> nonConflictingIncomingSettings = null, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            ChangedBy = changedBy;
            Conflicts = new ObservableCollection<SettingsConflictItem>(conflicts ?? Enumerable.Empty<SettingsConflictItem>());
            OtherIncomingSettings = new ObservableCollection<string>(nonConflictingIncomingSettings ?? Enumerable.Empty<string>());

            // The bulk buttons overwrite every row's KeepMine, including choices already made one
            // by one.
            KeepAllMineCommand = new DelegateCommand(() => SetAll(true));
            TakeAllTheirsCommand = new DelegateCommand(() => SetAll(false));

            // OK only closes the dialog. The caller reads SettingsToKeepMine afterwards, and
            // conflicts left unticked count as taking theirs.
            OkCommand = new DelegateCommand(() => { DialogResult = true; });
            CancelCommand = new DelegateCommand(() => { DialogResult = false; });
        }

        public string WindowTitle => "Settings Changed by Another User";

        public string Header => $"{ChangedBy} has saved changes to the Publisher settings while you have unsaved edits.";

        public string Description => "Choose which value to keep for each setting below. Your choices are merged into your unsaved changes only - nothing is saved until you click Apply or Save yourself.";

        public string ChangedBy { get; }

        public ObservableCollection<SettingsConflictItem> Conflicts { get; }
        public ObservableCollection<string> OtherIncomingSettings { get; }

        /// <summary>
        /// Empty when nothing else came in, so the summary line stays blank.
        /// </summary>
        public string OtherIncomingSummary => OtherIncomingSettings.Count > 0
            ? $"{OtherIncomingSettings.Count} other setting(s) they changed will be taken automatically because you have not edited them."
            : string.Empty;

        public ICommand KeepAllMineCommand { get; }
        public ICommand TakeAllTheirsCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        // Names of the conflicting settings the user wants to keep as their own value.
        public IReadOnlyList<string> SettingsToKeepMine => Conflicts.Where(conflict => conflict.KeepMine).Select(conflict => conflict.SettingName).ToList();

        private void SetAll(bool keepMine)
        {
            foreach (var conflict in Conflicts)
            {
                conflict.KeepMine = keepMine;
            }
        }
    }
}
