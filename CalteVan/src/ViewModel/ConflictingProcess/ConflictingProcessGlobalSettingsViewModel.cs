using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.UIResources;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using Microsoft.Win32;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TallaLin.Interfaces;
using TordeNia.Intune;

namespace CalteVan.ViewModel.ConflictingProcess
{
    /// <summary>
    /// The end-user notification's defaults: company logo, organization name and the notification
    /// languages, for every product (global) or for one Intune tenant (tenant mode, which edits a
    /// clone of the tenant and hands it back through <see cref="Tenant"/>). OK saves the languages'
    /// localization to the service.
    /// </summary>
    public class ConflictingProcessGlobalSettingsViewModel : ViewModelBase
    {
        private readonly ISubFormFactory _subFormFactory;
        private readonly ISettingsConfigApiClient _settingsClient;
        private string _companyLogoPath;
        private string _organizationName;
        private LocalizedNotificationSettingsCollection _languages;

        public override string FeatureUsageKey => "ConflictingProcessGlobalSettings";

        public ConflictingProcessGlobalSettingsViewModel(string companyLogoPath, string organizationName,
            LocalizedNotificationSettingsCollection selectedLanguages, ScriptRunnerEnums.DeferPolicy deferPolicy, int deferCount, int deferUntil,
            ScriptRunnerEnums.DeferPolicyDefaultAction deferPolicyDefaultAction, Tenant tenant, bool isMultitenant,
            ISubFormFactory subFormFactory, IRegistry registry, IValidationService validationService, IMessageDialogService messageDialogService,
            IAdditionalContentClient additionalContentClient, ILoggerFactory loggerFactory, ISettingsConfigApiClient settingsClient)
            : base(loggerFactory)
        {
            _subFormFactory = subFormFactory;
            _settingsClient = settingsClient;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;
            IsTenantMode = isMultitenant && tenant != null;
            // Tenant mode edits a clone, so Cancel leaves the caller's tenant untouched.
            Tenant = IsTenantMode ? tenant.Clone() : null;
            _companyLogoPath = IsTenantMode ? Tenant.CompanyLogoPath : companyLogoPath;
            _organizationName = IsTenantMode ? Tenant.OrganizationName : organizationName;
            _languages = selectedLanguages?.Clone() ?? new LocalizedNotificationSettingsCollection();
            DeferPolicy = deferPolicy;
            DeferCount = deferCount;
            DeferUntil = deferUntil;
            DeferPolicyDefaultAction = deferPolicyDefaultAction;
            Title = IsTenantMode ? "Tenant Notification Settings" : "Notification Default Settings";

            BrowseLogoCommand = new DelegateCommand(async () => await BrowseLogoAsync(), () => !IsLoading);
            ClearLogoCommand = new DelegateCommand(() => CompanyLogoPath = string.Empty);
            ManageLanguagesCommand = new DelegateCommand(ManageLanguages, () => _subFormFactory != null);
            OkCommand = new DelegateCommand(async () => await OkAsync(), () => !IsLoading);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public bool IsTenantMode { get; }

        /// <summary>The edited clone of the tenant in tenant mode; null otherwise.</summary>
        public Tenant Tenant { get; }

        public ScriptRunnerEnums.DeferPolicy DeferPolicy { get; }
        public int DeferCount { get; }
        public int DeferUntil { get; }
        public ScriptRunnerEnums.DeferPolicyDefaultAction DeferPolicyDefaultAction { get; }

        public string CompanyLogoPath
        {
            get => _companyLogoPath;
            set
            {
                if (SetProperty(ref _companyLogoPath, value ?? string.Empty))
                {
                    HasChanges = true;
                }
            }
        }

        public string OrganizationName
        {
            get => _organizationName;
            set
            {
                if (SetProperty(ref _organizationName, value ?? string.Empty))
                {
                    HasChanges = true;
                }
            }
        }

        public LocalizedNotificationSettingsCollection Languages
        {
            get => _languages;
            private set => SetProperty(ref _languages, value);
        }

        /// <summary>The text box that last had focus and its caret, where a placeholder is inserted.</summary>
        public string FocusedPropertyName { get; private set; }

        public int FocusedCaretIndex { get; private set; }

        public ICommand BrowseLogoCommand { get; }
        public ICommand ClearLogoCommand { get; }
        public ICommand ManageLanguagesCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        public string GetCompanyLogoPath() => CompanyLogoPath;

        public string GetOrganizationName() => OrganizationName;

        public void SetFocusedProperty(string propertyName, int caretIndex)
        {
            FocusedPropertyName = propertyName;
            FocusedCaretIndex = caretIndex;
        }

        private void ManageLanguages()
        {
            var view = _subFormFactory.CreateConflictingProcessLanguagesView(Languages, Languages.FirstOrDefault(l => l.IsDefault));
            if (view.ShowDialog() == true && view.DataContext is ConflictingProcessLanguagesViewModel languagesViewModel)
            {
                Languages = languagesViewModel.GetSelectedLanguages();
                HasChanges = true;
            }
        }

        private Task BrowseLogoAsync()
        {
            var dialog = new OpenFileDialog { CheckFileExists = true, Filter = "Images (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp" };
            if (dialog.ShowDialog() == true)
            {
                CompanyLogoPath = dialog.FileName;
            }

            return Task.CompletedTask;
        }

        /// <summary>Saves the languages' localization for the tenant (or globally) and closes with the edited values.</summary>
        private async Task OkAsync()
        {
            if (_settingsClient != null && Languages.Count > 0)
            {
                Languages.OrganizationName = OrganizationName;
                string file = Path.GetTempFileName();
                try
                {
                    Languages.Save(file);
                    string xml = File.ReadAllText(file);
                    bool saved = await ExecuteConfigApiCallAsync(() => _settingsClient.SaveNotificationLocalizationAsync(xml, Tenant?.Id.ToString()),
                        "saving the notification languages", Title).ConfigureAwait(true);
                    if (!saved)
                    {
                        return;
                    }
                }
                finally
                {
                    File.Delete(file);
                }
            }

            if (Tenant != null)
            {
                Tenant.CompanyLogoPath = CompanyLogoPath;
                Tenant.OrganizationName = OrganizationName;
            }

            DialogResult = true;
        }
    }
}
