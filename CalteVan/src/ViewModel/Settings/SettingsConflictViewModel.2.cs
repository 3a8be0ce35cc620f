using AlroRex.Factories;
using CalteVan.UIResources;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// One settings conflict row in the Keep Mine / Take Theirs dialog. Simple
    /// per-setting binary choice.
    /// </summary>
    public class SettingsConflictItem : BindableBase
    {
        /// <summary>
        /// A new row starts on Mine, so confirming without touching a row keeps the user's own
        /// value.
        /// </summary>
        private bool _keepMine = true;

        public SettingsConflictItem(string settingName, string myValue, string theirValue)
        {
            SettingName = settingName;
            MyValue = myValue;
            TheirValue = theirValue;
        }

        public string SettingName { get; }
        public string MyValue { get; }
        public string TheirValue { get; }

        /// <summary>
        /// Per-item choice. Defaults to keeping "Mine".
        /// </summary>
        public bool KeepMine
        {
            get => _keepMine;
            set
            {
                // Setting the same value again raises no change notification, which keeps the bulk
                // actions from notifying rows that are already set.
                if (_keepMine == value)
                {
                    return;
                }

                _keepMine = value;
                RaisePropertyChanged();
            }
        }
    }

    /// <summary>
    /// Backing model for the settings conflict dialog: shown when a settings save
    /// finds the settings changed by another user while there are unsaved edits.
    /// The admin picks Keep Mine or Take Theirs per named setting, or bulk-picks via
    /// "Keep all as mine" / "Take all theirs".
    /// </summary>
    public class SettingsConflictViewModel : ViewModelBase
    {
        public SettingsConflictViewModel(
            string changedBy,
            IEnumerable<SettingsConflictItem> conflicts,
            IEnumerable<string> nonConflictingIncomingSettings = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            ChangedBy = changedBy;
            // Null inputs become empty collections, so the bindings and SettingsToKeepMine never
            // see null.
            Conflicts = new ObservableCollection<SettingsConflictItem>(conflicts ?? Enumerable.Empty<SettingsConflictItem>());
            OtherIncomingSettings = new ObservableCollection<string>(nonConflictingIncomingSettings ?? Enumerable.Empty<string>());

            // The bulk commands overwrite every row, including rows the admin already set one by
            // one.
            KeepAllMineCommand = new DelegateCommand(() => SetAll(true));
            TakeAllTheirsCommand = new DelegateCommand(() => SetAll(false));
            // The commands only set DialogResult; the caller reads the choices after the dialog
            // closes.
            OkCommand = new DelegateCommand(() => DialogResult = true);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public string WindowTitle => "Settings Changed by Another User";

        public string Header => ChangedBy + " has saved changes to the Publisher settings while you have unsaved edits.";

        public string Description => "Choose which value to keep for each setting below. Your choices are merged into your unsaved changes only - nothing is saved until you click Apply or Save yourself.";

        public string ChangedBy { get; }

        public ObservableCollection<SettingsConflictItem> Conflicts { get; }

        /// <summary>
        /// Incoming setting changes that do not overlap with the editor's
        /// pending changes.
        /// </summary>
        public ObservableCollection<string> OtherIncomingSettings { get; }

        /// <summary>
        /// An empty string lets the view hide the summary when no other settings came in.
        /// </summary>
        public string OtherIncomingSummary => OtherIncomingSettings.Count == 0
            ? string.Empty
            : OtherIncomingSettings.Count + " other setting(s) they changed will be taken automatically because you have not edited them.";

        /// <summary>Bulk action and dialog commands.</summary>
        public ICommand KeepAllMineCommand { get; }
        public ICommand TakeAllTheirsCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>The setting names the admin chose MINE for, in row order.</summary>
        public IReadOnlyList<string> SettingsToKeepMine => Conflicts
            .Where(conflict => conflict.KeepMine)
            .Select(conflict => conflict.SettingName)
            .ToList();

        /// <summary>
        /// Each row raises its own change notification, so bound checkboxes update one at a time.
        /// </summary>
        private void SetAll(bool keepMine)
        {
            foreach (var conflict in Conflicts)
            {
                conflict.KeepMine = keepMine;
            }
        }
    }
}
