/*
 * Holds the wizard's supporting types. WizardPickerSection wraps a picker object and an optional
 * OK command: it waits for the picker to load, applies the command, and summarises the current
 * selection as a string. ConfigurationWizardTarget stands for one configuration being edited and
 * keeps its starting name next to the editable one. ConfigurationWizardCommitPlan collects pending
 * changes, keyed by configuration Guid where they target existing configurations. IsEmpty is true
 * only when every slot is null or empty and the requirements flag is false.
 */
using TordeNia;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    public sealed class WizardPickerSection
    {
        private readonly ICommand _okCommand;

        public WizardPickerSection(object picker, ICommand okCommand)
        {
            Picker = picker;
            _okCommand = okCommand;
        }

        public object Picker { get; }
        public bool IsAvailable => Picker != null;
        /// <summary>
        /// A null picker, or one that is not a ViewModelBase, counts as loaded, since there is
        /// nothing to wait for.
        /// </summary>
        public bool HasLoaded => !(Picker is ViewModelBase viewModel) || viewModel.IsLoaded;

        public void ApplyIfNeeded()
        {
            // Does nothing unless the picker has loaded, a command was given and it accepts a null
            // parameter, so calling this early or repeatedly is harmless.
            if (!HasLoaded || _okCommand == null || !_okCommand.CanExecute(null)) return;
            _okCommand.Execute(null);
        }

        public Task EnsureLoadedAsync(bool suppressErrorDialogs = false)
        {
            // Pickers that are not view models, including a null picker, get an already completed
            // task.
            return Picker is ViewModelBase viewModel
                ? viewModel.EnsureLoadedAsync(suppressErrorDialogs)
                : Task.CompletedTask;
        }

        public string GetSelectionSignature()
        {
            // Returns an empty string here, which matches the result when nothing is selected, so
            // the signature cannot tell an unloaded picker from an empty selection.
            if (!(Picker is SelectionViewModelBase selectable) || !HasLoaded)
                return string.Empty;

            var source = selectable.View?.SourceCollection;
            if (source == null)
                return string.Empty;

            // Items that are not ISelectable are skipped and null ids become empty strings before
            // the ordinal sort. For example, selected ids "b", null and "a" sort to "", "a", "b"
            // and join to "|a|b", so the same set gives the same signature in any order.
            var ids = source
                .OfType<ISelectable>()
                .Where(item => item.IsSelected)
                .Select(item => item.Id ?? string.Empty)
                .OrderBy(id => id, StringComparer.Ordinal);

            return string.Join("|", ids);
        }
    }

    public class ConfigurationWizardTarget : BindableBase
    {
        private string _displayName;

        public ConfigurationWizardTarget(Guid? configId, string displayName, bool isNew)
        {
            ConfigId        = configId;
            // A null name is stored as empty, and OriginalDisplayName keeps this starting value so
            // later edits can be compared with it.
            _displayName    = displayName ?? string.Empty;
            OriginalDisplayName = _displayName;
            IsNew           = isNew;
        }

        public Guid? ConfigId { get; }

        /// <summary>
        /// The base configuration is recognised only by having no id.
        /// </summary>
        public bool IsBaseConfiguration => ConfigId == null;

        public bool IsNew { get; }

        public string OriginalDisplayName { get; }

        public string DisplayName
        {
            get => _displayName;
            set
            {
                // DisplayNameForPicker is derived from DisplayName, so it is announced only when
                // SetProperty reports an actual change.
                if (SetProperty(ref _displayName, value))
                {
                    RaisePropertyChanged(nameof(DisplayNameForPicker));
                }
            }
        }

        /// <summary>
        /// Empty or whitespace names, such as "  ", show the fallback label, while DisplayName
        /// itself is left unchanged.
        /// </summary>
        public string DisplayNameForPicker =>
            string.IsNullOrWhiteSpace(DisplayName) ? "Unnamed Configuration" : DisplayName;
    }


    public class ConfigurationWizardCommitPlan
    {
        public RightClickOptions BaseRco { get; set; }
        /// <summary>
        /// The collections are created with the plan and have no setters, so callers fill them
        /// rather than replace them.
        /// </summary>
        public Dictionary<Guid, RightClickOptions> ExistingConfigurationRcos { get; } = new Dictionary<Guid, RightClickOptions>();
        public Dictionary<Guid, string> Renames { get; } = new Dictionary<Guid, string>();
        public List<ConfigurationWizardNewConfiguration> NewConfigurations { get; } = new List<ConfigurationWizardNewConfiguration>();

        public ConfigurationWizardDisplayInfoEdit ConfigMgrDisplayInfoEdit { get; set; }
        public Dictionary<Guid, ConfigurationWizardDisplayInfoEdit> ExistingConfigurationConfigMgrDisplayInfoEdits { get; } = new Dictionary<Guid, ConfigurationWizardDisplayInfoEdit>();

        public ConfigurationWizardIntuneDisplayInfoEdit IntuneDisplayInfoEdit { get; set; }
        public Dictionary<Guid, ConfigurationWizardIntuneDisplayInfoEdit> ExistingConfigurationIntuneDisplayInfoEdits { get; } = new Dictionary<Guid, ConfigurationWizardIntuneDisplayInfoEdit>();
        public bool ApplicationRequirementsChanged { get; set; }

        /// <summary>
        /// Renames are checked here, so a plan holding only renames does not count as empty.
        /// </summary>
        public bool IsEmpty =>
            BaseRco == null &&
            ExistingConfigurationRcos.Count == 0 &&
            Renames.Count == 0 &&
            NewConfigurations.Count == 0 &&
            ConfigMgrDisplayInfoEdit == null &&
            ExistingConfigurationConfigMgrDisplayInfoEdits.Count == 0 &&
            IntuneDisplayInfoEdit == null &&
            ExistingConfigurationIntuneDisplayInfoEdits.Count == 0 &&
            !ApplicationRequirementsChanged;
    }

    public class ConfigurationWizardNewConfiguration
    {
        /// <summary>
        /// DraftConfigId defaults to null when the new configuration has no draft id.
        /// </summary>
        public ConfigurationWizardNewConfiguration(string name, RightClickOptions rightClickOptions, Guid? draftConfigId = null)
        {
            Name = name;
            RightClickOptions = rightClickOptions;
            DraftConfigId = draftConfigId;
        }

        public string Name { get; }
        public RightClickOptions RightClickOptions { get; }
        public Guid? DraftConfigId { get; }
    }

    public class ConfigurationWizardDisplayInfoEdit
    {
        public string CustomLocalizedName { get; set; }
        public string CustomDescription { get; set; }
        public string CustomIconPath { get; set; }
    }

    public class ConfigurationWizardIntuneDisplayInfoEdit
    {
        public string CustomDescription { get; set; }
        public string CustomIconPath { get; set; }
    }
}
