using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// The Advanced tab: proxy, content repositories, script runner, folders, disabled features and
    /// timestamping, edited through <see cref="AdvancedOptionsSettingWrapper"/> and written into the
    /// settings on Apply. Changing the additional content folder can move the existing content
    /// (<see cref="TryMigrateAdditionalContentAsync"/>).
    /// </summary>
    public partial class AdvancedTabViewModel
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IAdditionalContentClient _additionalContentClient;
        private readonly ILocalContentClient _localContentClient;
        private bool _isDialogOpen;

        public override string FeatureUsageKey => "AdvancedOptions";

        public AdvancedTabViewModel(ICoreSettingsService coreSettingsService, IAdditionalContentClient additionalContentClient,
            ILocalContentClient localContentClient, IMessageDialogService messageDialogService, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _additionalContentClient = additionalContentClient;
            _localContentClient = localContentClient;
            MessageDialogService = messageDialogService;
            Title = "Advanced";
            AdvancedOptions = new AdvancedOptionsSettingWrapper(_coreSettingsService.GetCoreSettings(), _uiLogger);
            AdvancedOptions.PropertyChanged += OnAdvancedOptionsChanged;
            IsDialogOpenEvent = isOpen => IsDialogOpen = isOpen;

            OpenLocalContentListCommand = new DelegateCommand(OpenLocalContentListDialogAsync, () => _localContentClient != null && !IsDialogOpen);
            OpenAdditionalContentInventoryCommand = new DelegateCommand(OpenAdditionalContentInventoryDialogAsync, () => _additionalContentClient != null && !IsDialogOpen);
            BrowseLocalContentRepositoryCommand = new DelegateCommand(() => AdvancedOptions.LocalContentRepository = BrowseFolder(AdvancedOptions.LocalContentRepository));
            BrowseAdditionalContentRepositoryCommand = new DelegateCommand(() => AdvancedOptions.AdditionalContentRepository = BrowseFolder(AdvancedOptions.AdditionalContentRepository));
            BrowseSettingsBackupFolderCommand = new DelegateCommand(() => AdvancedOptions.SettingsBackupFolder = BrowseFolder(AdvancedOptions.SettingsBackupFolder));
            BrowseTemporaryFolderCommand = new DelegateCommand(() => AdvancedOptions.TemporaryFolderLocation = BrowseFolder(AdvancedOptions.TemporaryFolderLocation));
        }

        public AdvancedOptionsSettingWrapper AdvancedOptions { get; }

        /// <summary>The window the tab's dialogs are owned by.</summary>
        public Window Owner { get; set; }

        /// <summary>Handed to the tab's dialogs, which report through it whether they are open.</summary>
        public Action<bool> IsDialogOpenEvent { get; }

        public bool IsDialogOpen
        {
            get => _isDialogOpen;
            private set
            {
                if (SetProperty(ref _isDialogOpen, value))
                {
                    UpdateCommandStates(OpenLocalContentListCommand, OpenAdditionalContentInventoryCommand);
                }
            }
        }

        public ICommand OpenLocalContentListCommand { get; }
        public ICommand OpenAdditionalContentInventoryCommand { get; }
        public ICommand BrowseLocalContentRepositoryCommand { get; }
        public ICommand BrowseAdditionalContentRepositoryCommand { get; }
        public ICommand BrowseSettingsBackupFolderCommand { get; }
        public ICommand BrowseTemporaryFolderCommand { get; }

        public override bool HasErrors => base.HasErrors || AdvancedOptions.HasErrors;

        public override void SetSettings(CoreSettings settings)
        {
            AdvancedOptions.ApplyTo(settings);
        }

        public override Task ReloadFromSettingsAsync()
        {
            AdvancedOptions.UpdateFrom(_coreSettingsService.GetCoreSettings());
            return Task.CompletedTask;
        }

        /// <summary>
        /// Asks whether the existing additional content moves with a changed folder, and moves it;
        /// false stops the save.
        /// </summary>
        public Task<bool> TryMigrateAdditionalContentAsync(CoreSettings settings) => ConfirmAdditionalContentFolderChangeAsync(settings);

        /// <summary>
        /// The tab's entries in the settings form's misconfiguration warning: one per error its fields
        /// hold, none while setting validation is disabled.
        /// </summary>
        public System.Collections.Generic.List<TordeNia.MisconfiguredItem> GetMisconfiguredItemsAdvanced(bool settingValidationDisabled)
        {
            var items = new System.Collections.Generic.List<TordeNia.MisconfiguredItem>();
            if (settingValidationDisabled)
            {
                return items;
            }

            foreach (string error in AdvancedOptions.ErrorsCollection.Concat(ValidationErrors.Where(e => e.Severity == ValidationSeverity.Error).Select(e => e.ErrorMessage)))
            {
                if (!string.IsNullOrEmpty(error))
                {
                    items.Add(new TordeNia.MisconfiguredItem(error, TordeNia.SettingTab.Advanced));
                }
            }

            return items;
        }

        public void NormalizeAdditionalContentRepositoryPath()
        {
            AdvancedOptions.AdditionalContentRepository = NormalizeFolder(AdvancedOptions.AdditionalContentRepository);
        }

        public void NormalizeLocalContentRepositoryPath()
        {
            AdvancedOptions.LocalContentRepository = NormalizeFolder(AdvancedOptions.LocalContentRepository);
        }

        /// <summary>
        /// Trims blanks and a trailing separator, so "D:\Content\ " and "D:\Content" are one folder;
        /// a drive root keeps its separator and a blank path stays empty (the default folder).
        /// </summary>
        internal static string NormalizeFolder(string path)
        {
            string trimmed = (path ?? string.Empty).Trim();
            if (trimmed.Length == 0)
            {
                return string.Empty;
            }

            string withoutSeparator = trimmed.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            return withoutSeparator.Length == 0 || withoutSeparator.EndsWith(":", StringComparison.Ordinal) ? withoutSeparator + "\\" : withoutSeparator;
        }

        private void OnAdvancedOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            PublishSettingsChanged();
        }

        private static string BrowseFolder(string current)
        {
            using var dialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = current ?? string.Empty };
            return dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK ? dialog.SelectedPath : current;
        }
    }
}
