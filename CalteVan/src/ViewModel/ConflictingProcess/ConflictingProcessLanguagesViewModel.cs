/*
 * Backs a dialog where the user moves languages between an "available" grid and a "selected" grid
 * and picks one selected language as the default. The constructor prepares the starting list of
 * selected languages and a default (English when none is given), then fills both grids and only
 * after that builds the commands. Add and Remove move LanguageItem objects between the two nested
 * collection view models, move the selection to a neighbouring row and raise
 * FocusAfterMoveRequested for the view. Each change of selection, filter or default re-evaluates
 * every command through UpdateCommandStates. Ok writes the IsDefault flags onto the selected
 * settings before setting DialogResult.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using AlroRex.UI.Services;
using evlaDex.Shared;
using evlaDex.Shared.Models;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel.ConflictingProcess
{
    public class ConflictingProcessLanguagesViewModel : ViewModelBase
    {
        /// <summary>
        /// Starting list built by the constructor; it always contains an entry sharing the
        /// default's two-letter language code.
        /// </summary>
        private readonly LocalizedNotificationSettingsCollection _initialSelectedLanguages;
        private readonly LocalizedNotificationSettings _initialDefaultLanguage;
        private readonly AvailableLanguagesViewModel _availableLanguagesVM;
        private readonly SelectedLanguagesViewModel _selectedLanguagesVM;
        /// <summary>
        /// Written directly in InitializeCollections so no flag or command update runs before the
        /// commands exist; later changes go through DefaultLanguage.
        /// </summary>
        private LanguageItem _defaultLanguage;

        /// <summary>
        /// Raised after every add or remove so the view can focus the named grid; Item is null when
        /// that grid has no rows left.
        /// </summary>
        public event EventHandler<LanguageFocusEventArgs> FocusAfterMoveRequested;

        public enum LanguageGrid
        {
            Available,
            Selected,
        }

        public sealed class LanguageFocusEventArgs : EventArgs
        {
            public LanguageFocusEventArgs(LanguageGrid grid, LanguageItem item)
            {
                Grid = grid;
                Item = item;
            }

            public LanguageGrid Grid { get; }
            public LanguageItem Item { get; }
        }

        public sealed class AvailableLanguagesViewModel : CollectionViewModelBase<LanguageItem>
        {
            private readonly ConflictingProcessLanguagesViewModel _parent;
            private string _filterText;

            public AvailableLanguagesViewModel(ConflictingProcessLanguagesViewModel parent)
                : base(null)
            {
                _parent = parent;
            }

            /// <summary>
            /// Each real change re-runs FilterMethod over the rows through RefreshView.
            /// </summary>
            public string FilterText
            {
                get => _filterText;
                set
                {
                    if (SetProperty(ref _filterText, value))
                    {
                        RefreshView();
                    }
                }
            }

            /// <summary>
            /// Keeps every row when the filter is blank; otherwise does a case-insensitive
            /// substring match on DisplayName, so "an" matches "German" and "Spanish".
            /// </summary>
            public override bool FilterMethod(LanguageItem item)
            {
                if (string.IsNullOrWhiteSpace(FilterText))
                {
                    return true;
                }

                return item.DisplayName.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0;
            }

            /// <summary>
            /// Lets the parent re-check Add, Remove and the tooltip whenever rows are selected or
            /// deselected here.
            /// </summary>
            protected override void OnSelectionChanged()
            {
                base.OnSelectionChanged();
                _parent.UpdateCommandStates();
            }
        }

        public sealed class SelectedLanguagesViewModel : CollectionViewModelBase<LanguageItem>
        {
            private readonly ConflictingProcessLanguagesViewModel _parent;
            private string _filterText;

            public SelectedLanguagesViewModel(ConflictingProcessLanguagesViewModel parent)
                : base(null)
            {
                _parent = parent;
            }

            public string FilterText
            {
                get => _filterText;
                set
                {
                    if (SetProperty(ref _filterText, value))
                    {
                        RefreshView();
                    }
                }
            }

            public override bool FilterMethod(LanguageItem item)
            {
                if (string.IsNullOrWhiteSpace(FilterText))
                {
                    return true;
                }

                return item.DisplayName.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0;
            }

            /// <summary>
            /// Same hook as in the available grid, so Remove and the tooltip follow this grid's
            /// selection.
            /// </summary>
            protected override void OnSelectionChanged()
            {
                base.OnSelectionChanged();
                _parent.UpdateCommandStates();
            }
        }

        public class LanguageItem : BindableBase, ISelectable
        {
            private bool _isRowSelected;
            private bool _isSelected;

            public LocalizedNotificationSettings Settings { get; set; }

            /// <summary>
            /// Falls back to an empty string when Settings or its Culture is missing, so filtering
            /// and sorting never receive null.
            /// </summary>
            public string DisplayName => this.Settings?.Culture?.DisplayName ?? string.Empty;

            public string Id => this.Settings?.Culture?.Name ?? string.Empty;

            public bool IsRowSelected
            {
                get => _isRowSelected;
                set => SetProperty(ref _isRowSelected, value);
            }

            public bool IsSelected
            {
                get => _isSelected;
                set => SetProperty(ref _isSelected, value);
            }
        }

        public override string FeatureUsageKey => "ConflictingProcessLanguages";

        public ConflictingProcessLanguagesViewModel(
            LocalizedNotificationSettingsCollection selectedLanguages,
            LocalizedNotificationSettings defaultLanguage,
            IMessageDialogService messageDialogService = null)
            : base(null)
        {
            // Works on the Clone() results rather than the objects passed in, and starts from an
            // empty collection when none is given.
            _initialSelectedLanguages = selectedLanguages?.Clone() ?? new LocalizedNotificationSettingsCollection();
            _initialDefaultLanguage = defaultLanguage?.Clone();
            MessageDialogService = messageDialogService;
            _availableLanguagesVM = new AvailableLanguagesViewModel(this);
            _selectedLanguagesVM = new SelectedLanguagesViewModel(this);

            // With no default passed in, a neutral English entry is created, marked default and
            // run through Translator.ResetToDefault.
            if (_initialDefaultLanguage == null)
            {
                _initialDefaultLanguage = new LocalizedNotificationSettings(new CultureInfo("en"), isDefault: true);
                Translator.ResetToDefault(_initialDefaultLanguage);
            }

            // Matching is by two-letter code, so a selected "en-GB" counts as present for an "en"
            // default and nothing is appended; with only "de" and "fr" selected, the "en" default
            // is added.
            if (!_initialSelectedLanguages.Any(l => l.Culture.TwoLetterISOLanguageName == _initialDefaultLanguage.Culture.TwoLetterISOLanguageName))
            {
                _initialSelectedLanguages.Add(_initialDefaultLanguage);
            }

            // Collections must be filled before the commands are made, and commands must exist
            // before UpdateCommandStates can cast them.
            InitializeCollections();
            InitializeCommands();
        }

        public AvailableLanguagesViewModel AvailableLanguages => _availableLanguagesVM;

        public SelectedLanguagesViewModel SelectedLanguages => _selectedLanguagesVM;

        public ICommand AddLanguagesCommand { get; private set; }

        public ICommand RemoveLanguagesCommand { get; private set; }

        public ICommand ClearAvailableFilterCommand { get; private set; }

        public ICommand ClearSelectedFilterCommand { get; private set; }

        public ICommand OkCommand { get; private set; }

        public ICommand CancelCommand { get; private set; }

        public LanguageItem DefaultLanguage
        {
            get => _defaultLanguage;
            set
            {
                // Only a real change rewrites the IsDefault flags and refreshes the commands,
                // which also lets Remove act on the previous default.
                if (SetProperty(ref _defaultLanguage, value))
                {
                    UpdateDefaultLanguageFlags();
                    UpdateCommandStates();
                }
            }
        }

        /// <summary>
        /// Worked out on each read; UpdateCommandStates raises its change so the view reads it
        /// again.
        /// </summary>
        public string RemoveButtonTooltip
        {
            get
            {
                var selectedItems = SelectedLanguages.SelectedItems.ToList();

                // Names of the selected rows are compared with the default case-insensitively,
                // like RemoveLanguages and CanRemoveLanguages do.
                if (selectedItems.Any() && DefaultLanguage != null &&
                    selectedItems.Any(item => string.Equals(item.Settings.Culture.Name, DefaultLanguage.Settings.Culture.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    return "The default language cannot be removed. Change the default language before removing it.";
                }
                return "Remove selected language(s)";
            }
        }

        private void InitializeCommands()
        {
            AddLanguagesCommand = new DelegateCommand<object>(
                AddLanguages,
                CanAddLanguages);

            RemoveLanguagesCommand = new DelegateCommand<object>(
                RemoveLanguages,
                CanRemoveLanguages);

            // Each clear command is enabled only while its grid has filter text.
            ClearAvailableFilterCommand = new DelegateCommand(ClearAvailableFilter, () => !string.IsNullOrEmpty(_availableLanguagesVM.FilterText));
            ClearSelectedFilterCommand = new DelegateCommand(ClearSelectedFilter, () => !string.IsNullOrEmpty(_selectedLanguagesVM.FilterText));
            OkCommand = new DelegateCommand(Ok, CanOk);
            CancelCommand = new DelegateCommand(Cancel);
        }

        private void InitializeCollections()
        {
            foreach (var lang in _initialSelectedLanguages)
            {
                var item = new LanguageItem
                {
                    Settings = lang
                };
                SelectedLanguages.AddItem(item);
            }

            // Cultures whose parent is the invariant culture are the neutral languages; "iv" is
            // the invariant culture's own code and is dropped, and the rest are sorted by display
            // name.
            var languages = CultureInfo.GetCultures(CultureTypes.AllCultures)
                .Where(ci =>
                    ci.Parent == CultureInfo.InvariantCulture &&
                    ci.TwoLetterISOLanguageName != "iv")
                .OrderBy(ci => ci.DisplayName);

            foreach (var culture in languages)
            {
                // A language stays out of the available grid when any selected entry shares its
                // two-letter code, so a selected "pt-BR" hides "pt".
                bool alreadySelected = SelectedLanguages.Items.Any(l => l.Settings.Culture.TwoLetterISOLanguageName == culture.TwoLetterISOLanguageName);

                if (!alreadySelected)
                {
                    var item = new LanguageItem
                    {
                        Settings = new LocalizedNotificationSettings(culture)
                    };
                    AvailableLanguages.AddItem(item);
                }
            }
            // The default is found by full culture name, or else by the first entry with the same
            // two-letter name, so a selected "de-AT" stands for a default of "de".
            _defaultLanguage = SelectedLanguages.Items.FirstOrDefault(l =>
                l.Settings.Culture.Name == _initialDefaultLanguage.Culture.Name)
                ?? SelectedLanguages.Items.FirstOrDefault(l =>
                l.Settings.Culture.TwoLetterISOLanguageName == _initialDefaultLanguage.Culture.TwoLetterISOLanguageName);
        }

        private void AddLanguages(object parameter)
        {
            var selected = AvailableLanguages.SelectedItems.ToList();

            if (selected.Count == 0)
            {
                return;
            }

            // Position taken before the rows are removed, so it names the slot the moved rows
            // leave behind.
            var vacatedIndex = AvailableLanguages.IndexOf(selected[0]);

            foreach (var item in selected)
            {
                var lang = item.Settings;

                // Only languages the translator supports are passed to ResetToDefault; other
                // languages move over without that call.
                if (Translator.IsLanguageSupported(lang.Culture))
                {
                    Translator.ResetToDefault(lang);
                }
                // The moved item is deselected so it does not arrive selected in the other grid.
                item.IsSelected = false;
                AvailableLanguages.RemoveItem(item);
                SelectedLanguages.AddItem(item);
            }

            // When this add leaves exactly one selected language, it becomes the default through
            // the property, which also sets its IsDefault flag.
            if (SelectedLanguages.Items.Count == 1)
            {
                DefaultLanguage = SelectedLanguages.Items[0];
            }

            UpdateCommandStates();
            MoveCaretToFollowUpRow(AvailableLanguages, LanguageGrid.Available, vacatedIndex);
        }

        private bool CanAddLanguages(object parameter) => AvailableLanguages.SelectedItemsCount > 0;

        private void RemoveLanguages(object parameter)
        {
            var selected = SelectedLanguages.SelectedItems.ToList();

            if (selected.Count == 0)
            {
                return;
            }

            // The current default is held back; when no default is set, every selected row may be
            // removed.
            var deletableItems = selected.Where(item =>
                DefaultLanguage == null ||
                !string.Equals(item.Settings.Culture.Name, DefaultLanguage.Settings.Culture.Name, StringComparison.OrdinalIgnoreCase))
                .ToList();

            // Nothing moved, but states are still refreshed so the tooltip explains why.
            if (deletableItems.Count == 0)
            {
                UpdateCommandStates();
                return;
            }

            var vacatedIndex = SelectedLanguages.IndexOf(deletableItems[0]);

            foreach (var item in deletableItems)
            {
                item.IsSelected = false;
                SelectedLanguages.RemoveItem(item);

                // Counts rows whose display name sorts before the returned item, which gives the
                // alphabetical slot; with Danish, French, Italian listed, German goes in at 2.
                int insertIndex = AvailableLanguages.Items.TakeWhile(l =>
                    string.Compare(l.DisplayName, item.DisplayName, StringComparison.OrdinalIgnoreCase) < 0).Count();

                AvailableLanguages.Items.Insert(insertIndex, item);
            }

            UpdateCommandStates();
            MoveCaretToFollowUpRow(SelectedLanguages, LanguageGrid.Selected, vacatedIndex);
        }

        private void MoveCaretToFollowUpRow(
            CollectionViewModelBase<LanguageItem> source,
            LanguageGrid grid,
            int vacatedIndex)
        {
            // Reads the grid's view after the move, so rows hidden by the filter cannot become the
            // follow-up row.
            var remaining = source.View.Cast<LanguageItem>().ToList();
            var followUp = ResolveFollowUpSelection(remaining, vacatedIndex);

            if (followUp != null)
            {
                source.SelectSingle(followUp);
            }

            // Raised even when followUp is null so the view can still place focus in the grid.
            FocusAfterMoveRequested?.Invoke(
                this,
                new LanguageFocusEventArgs(grid, followUp));
        }

        /// <summary>
        /// Picks the row now at the vacated position, clamped to the last row; with 3 rows left and
        /// index 5 it returns row 2, with index -1 row 0, and null when nothing remains.
        /// </summary>
        internal static LanguageItem ResolveFollowUpSelection(IReadOnlyList<LanguageItem> remaining, int vacatedIndex)
        {
            if (remaining == null || remaining.Count == 0)
            {
                return null;
            }

            if (vacatedIndex < 0)
            {
                return remaining[0];
            }

            var index = Math.Min(vacatedIndex, remaining.Count - 1);
            return remaining[index];
        }

        private bool CanRemoveLanguages(object parameter)
        {
            var selected = SelectedLanguages.SelectedItems.ToList();

            if (selected.Count == 0)
            {
                return false;
            }

            // Enabled when at least one selected row is not the default, so a mix of default and
            // other rows can still be removed.
            return selected.Any(item =>
                DefaultLanguage == null ||
                !string.Equals(item.Settings.Culture.Name, DefaultLanguage.Settings.Culture.Name, StringComparison.OrdinalIgnoreCase));
        }

        private void ClearAvailableFilter()
        {
            AvailableLanguages.FilterText = string.Empty;
        }

        private void ClearSelectedFilter()
        {
            SelectedLanguages.FilterText = string.Empty;
        }

        private bool CanOk()
        {
            // OK is blocked only while languages are selected but none is the default; an empty
            // list may be confirmed.
            return SelectedLanguages.Items.Count == 0 || DefaultLanguage != null;
        }

        private void Ok()
        {
            if (DefaultLanguage != null)
            {
                foreach (var langItem in SelectedLanguages.Items)
                {
                    // Exactly the rows whose culture name equals the default's, ignoring case, end
                    // with IsDefault true; all others are set false.
                    langItem.Settings.IsDefault =
                        string.Equals(langItem.Settings.Culture.Name, DefaultLanguage.Settings.Culture.Name, StringComparison.OrdinalIgnoreCase);
                }
            }

            DialogResult = true;
        }

        private void Cancel()
        {
            DialogResult = false;
        }

        /// <summary>
        /// Relies on InitializeCommands having run, since each command is cast to its concrete
        /// DelegateCommand type.
        /// </summary>
        private void UpdateCommandStates()
        {
            RaisePropertyChanged(nameof(RemoveButtonTooltip));
            ((DelegateCommand<object>)AddLanguagesCommand).RaiseCanExecuteChanged();
            ((DelegateCommand<object>)RemoveLanguagesCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ClearAvailableFilterCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)ClearSelectedFilterCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
        }

        private void UpdateDefaultLanguageFlags()
        {
            // With no default there is nothing to mark, so the flags keep their old values.
            if (_defaultLanguage == null)
            {
                return;
            }

            foreach (var langItem in SelectedLanguages.Items)
            {
                // Compare culture names: current selected item vs. chosen default item
                bool isDefaultItem = string.Equals(
                    langItem.Settings.Culture.Name,
                    _defaultLanguage.Settings.Culture.Name,
                    StringComparison.OrdinalIgnoreCase);

                langItem.Settings.IsDefault = isDefaultItem;
            }
            // Refreshes the grid so rows bound to IsDefault show the new flags.
            SelectedLanguages.RefreshView();
        }

        /// <summary>
        /// Builds a new collection from each selected item's Settings in grid order, including the
        /// IsDefault values that Ok wrote.
        /// </summary>
        public LocalizedNotificationSettingsCollection GetSelectedLanguages()
        {
            var result = new LocalizedNotificationSettingsCollection();

            foreach (var item in SelectedLanguages.Items)
            {
                result.Add(item.Settings);
            }

            return result;
        }

        public LocalizedNotificationSettings GetDefaultLanguage()
        {
            // Null when no default is chosen.
            return DefaultLanguage?.Settings;
        }
    }
}
