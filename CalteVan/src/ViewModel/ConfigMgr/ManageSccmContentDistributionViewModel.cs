using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Input;
using TordeNia.ConfigMgr;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigurationWizard;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// Composes the distribution-point group picker for a target inside its own dialog.
    /// Holds a WizardPickerSection wrapping the SMS DP-group picker so we use the wizard's
    /// EnsureLoaded / GetSelectionSignature / ApplyIfNeeded contract.
    /// </summary>
    public class ManageSccmContentDistributionViewModel : ViewModelBase
    {
        private bool _contentDistributionEnabled = true;

        private readonly ConfigMgrDistributionOverride _sourceOverride;
        private bool _contentDistributionOverridden;

        public override string FeatureUsageKey => "ManageSccmContentDistribution";

        public ManageSccmContentDistributionViewModel(
            ISubFormFactory subFormFactory,
            string targetDisplayName,
            ConfigMgrDistributionOverride sourceOverride)
            : base(null)
        {
            if (subFormFactory == null)
            {
                throw new ArgumentNullException(nameof(subFormFactory));
            }

            WindowTitle = $"Manage Content Distribution - {targetDisplayName}";

            _sourceOverride = sourceOverride;
            // An existing override means the target was already overridden, so the toggle starts
            // on; with none, distribution defaults to enabled.
            _contentDistributionOverridden = sourceOverride != null;
            _contentDistributionEnabled = sourceOverride?.Enabled ?? true;

            var preSelectedIds = (sourceOverride?.DistributionPointGroups ?? new List<SmsDistributionPointGroup>())
                .Select(g => g.GroupId)
                .ToList();

            // The view is created only to obtain its view model; the cast throws if the
            // DataContext is some other type.
            var dpGroupPicker = (SmsDistributionPointGroupViewModel)subFormFactory.CreateSmsDistributionPointGroupView(
                targetDisplayName, preSelectedIds).DataContext;

            ContentDistributionSection = new WizardPickerSection(dpGroupPicker, dpGroupPicker?.OkCommand);

            OkCommand = new DelegateCommand(() =>
            {
                DialogResult = true;
            });

            CancelCommand = new DelegateCommand(() =>
            {
                DialogResult = false;
            });
        }

        public string WindowTitle { get; }

        public bool ContentDistributionOverridden
        {
            get => _contentDistributionOverridden;
            set => SetProperty(ref _contentDistributionOverridden, value);
        }

        public bool ContentDistributionEnabled
        {
            get => _contentDistributionEnabled;
            set => SetProperty(ref _contentDistributionEnabled, value);
        }

        /// <summary>
        /// Exposes the wizard's WizardPickerSection contract so the host can drive preload
        /// and final-state capture of the DP-group picker.
        /// </summary>
        public WizardPickerSection ContentDistributionSection { get; }

        /// <summary>OK button: sets the dialog result to true.</summary>
        public ICommand OkCommand { get; }

        public ICommand CancelCommand { get; }

        /// <summary>
        /// Materializes the per-target <see cref="ConfigMgrDistributionOverride"/> from the picker's
        /// current view state. Returns null when the override is not enabled.
        /// </summary>
        public ConfigMgrDistributionOverride BuildDistributionOverride()
        {
            if (!ContentDistributionOverridden)
            {
                return null;
            }

            // Commit pending picker edits before reading the selection, or the result could miss
            // the latest choices.
            ContentDistributionSection.ApplyIfNeeded();

            List<SmsDistributionPointGroup> groups;

            // If the picker never loaded, its items hold nothing meaningful, so the source groups
            // are carried over unchanged.
            if (ContentDistributionSection.HasLoaded && ContentDistributionSection.Picker is SmsDistributionPointGroupViewModel dpGroupPicker)
            {
                var selectedIds = dpGroupPicker.GetSelectedItemIds();

                // Only groups still present in the picker's items are kept; a selected ID with no
                // matching item is dropped.
                groups = dpGroupPicker.Items
                    .Where(item => selectedIds.Contains(item.Id))
                    .Select(item => new SmsDistributionPointGroup(item.Name, item.Id))
                    .ToList();
            }
            else
            {
                groups = (_sourceOverride?.DistributionPointGroups ?? new List<SmsDistributionPointGroup>())
                    .Select(g => (SmsDistributionPointGroup)g.Clone())
                    .ToList();
            }

            return new ConfigMgrDistributionOverride
            {
                Enabled = ContentDistributionEnabled,
                DistributionPointGroups = groups
            };
        }

        /// <summary>
        /// Steps to warm the picker's cached collections so a subsequent signature captures the
        /// preexisting state instead of an "unloaded" sentinel.
        /// </summary>
        public IEnumerable<Func<Task>> GetPreloadSteps()
        {
            yield return () => ContentDistributionSection.EnsureLoadedAsync(true);
        }

        /// <summary>
        /// Stable signature combining the override toggle/enabled flags with the picker's sorted
        /// selection IDs.
        /// </summary>
        public string GetStateSignature()
        {
            var sb = new StringBuilder();
            sb.Append(ContentDistributionOverridden).Append(';').Append(ContentDistributionEnabled).Append(';');
            // Until the picker loads, the source IDs stand in for its selection, so comparing
            // signatures before and after shows whether the override changed.
            sb.Append(ContentDistributionSection.HasLoaded
                ? ContentDistributionSection.GetSelectionSignature()
                : JoinIds((_sourceOverride?.DistributionPointGroups ?? new List<SmsDistributionPointGroup>())
                    .Select(g => g.GroupId)));
            return sb.ToString();
        }

        private static string JoinIds(IEnumerable<string> ids)
        {
            return ids == null
                ? string.Empty
                : string.Join("|", ids.Select(id => id ?? string.Empty).OrderBy(id => id, StringComparer.Ordinal));
        }
    }
}
