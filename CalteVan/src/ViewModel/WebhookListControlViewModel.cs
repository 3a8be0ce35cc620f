using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using TordeNia;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Alerts › Webhooks: the Teams/Slack webhooks that the service notifies, edited in the webhook
    /// editor. The list and its on/off switch are settings that Apply saves.
    /// </summary>
    public class WebhookListControlViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ISettingsConfigApiClient _settingsClient;
        private readonly IValidationService _validationService;
        private bool _loading;
        private bool _webhooksEnabled;
        private NotificationWebhookWrapper _selectedWebhook;

        public WebhookListControlViewModel(
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            ISettingsConfigApiClient settingsClient,
            IEventAggregator eventAggregator,
            IMessageDialogService messageDialogService,
            IValidationService validationService = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _settingsClient = settingsClient;
            _validationService = validationService;
            EventAggregator = eventAggregator;
            MessageDialogService = messageDialogService;
            ValidationService = validationService;

            AddCommand = new DelegateCommand(AddWebhook, () => WebhooksEnabled);
            EditCommand = new DelegateCommand(EditWebhook, () => WebhooksEnabled && SelectedWebhook != null);
            RemoveCommand = new DelegateCommand(RemoveWebhook, () => WebhooksEnabled && SelectedWebhook != null);
            TestCommand = new DelegateCommand(async () => await TestWebhookAsync(), () => SelectedWebhook != null && _settingsClient != null);

            LoadFrom(_coreSettingsService.GetCoreSettings());
        }

        public ObservableCollection<NotificationWebhookWrapper> Webhooks { get; } = new ObservableCollection<NotificationWebhookWrapper>();

        public bool WebhooksEnabled
        {
            get => _webhooksEnabled;
            set
            {
                if (SetProperty(ref _webhooksEnabled, value))
                {
                    UpdateCommandStates(AddCommand, EditCommand, RemoveCommand);
                    OnListEdited();
                }
            }
        }

        public NotificationWebhookWrapper SelectedWebhook
        {
            get => _selectedWebhook;
            set
            {
                if (SetProperty(ref _selectedWebhook, value))
                {
                    UpdateCommandStates(EditCommand, RemoveCommand, TestCommand);
                }
            }
        }

        public ICommand AddCommand { get; }
        public ICommand EditCommand { get; }
        public ICommand RemoveCommand { get; }
        public ICommand TestCommand { get; }

        /// <summary>Writes the switch and the webhooks into the settings that Apply saves.</summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            settings.WebhookNotifications = WebhooksEnabled;
            settings.NotificationWebhooks.Clear();
            settings.NotificationWebhooks.AddRange(Webhooks.Select(w => w.Model));
        }

        public override Task ReloadFromSettingsAsync()
        {
            LoadFrom(_coreSettingsService.GetCoreSettings());
            return Task.CompletedTask;
        }

        private void LoadFrom(CoreSettings settings)
        {
            _loading = true;
            try
            {
                WebhooksEnabled = settings?.WebhookNotifications ?? false;
                Webhooks.Clear();
                foreach (NotificationWebhook webhook in settings?.NotificationWebhooks ?? Enumerable.Empty<NotificationWebhook>())
                {
                    Webhooks.Add(new NotificationWebhookWrapper(webhook.Clone(), _validationService));
                }

                SelectedWebhook = null;
            }
            finally
            {
                _loading = false;
            }

            ResetChangeTracking();
        }

        private void OnListEdited()
        {
            if (!_loading)
            {
                PublishSettingsChanged();
            }
        }

        /// <summary>Opens the editor on a copy of the webhook; returns the edited copy, or null on Cancel.</summary>
        private NotificationWebhookWrapper Edit(NotificationWebhook webhook)
        {
            var view = _subFormFactory.CreateWebhookEditorView(webhook);
            if (view.ShowDialog() == true && view.DataContext is WebhookEditorViewModel editor)
            {
                return editor.NotificationWebhook;
            }

            return null;
        }

        private void AddWebhook()
        {
            NotificationWebhookWrapper added = Edit(new NotificationWebhook());
            if (added != null)
            {
                Webhooks.Add(added);
                SelectedWebhook = added;
                OnListEdited();
            }
        }

        private void EditWebhook()
        {
            NotificationWebhookWrapper current = SelectedWebhook;
            NotificationWebhookWrapper edited = Edit(current.Model);
            if (edited != null)
            {
                Webhooks[Webhooks.IndexOf(current)] = edited;
                SelectedWebhook = edited;
                OnListEdited();
            }
        }

        private void RemoveWebhook()
        {
            NotificationWebhookWrapper current = SelectedWebhook;
            if (MessageDialogService?.ShowQuestion($"Remove the webhook '{current.Label}'?", "Remove Webhook", MessageDialogButton.YesNo) != MessageDialogResult.Yes)
            {
                return;
            }

            Webhooks.Remove(current);
            SelectedWebhook = null;
            OnListEdited();
        }

        /// <summary>Has the service post a test message to the selected webhook.</summary>
        private async Task TestWebhookAsync()
        {
            var request = new WebhookTestRequestDto
            {
                Webhook = SelectedWebhook.Model,
                Message = "Test message from the publishing settings."
            };
            WebhookTestResultDto result = await ExecuteConfigApiCallAsync(() => _settingsClient.TestWebhookAsync(request),
                "testing the webhook", "Test Webhook").ConfigureAwait(true);
            if (result?.Success == true)
            {
                MessageDialogService?.ShowInformation("The test message was sent.", "Test Webhook", MessageDialogButton.OK);
            }
            else if (result != null)
            {
                MessageDialogService?.ShowError("The test message could not be sent: " + result.ErrorMessage, "Test Webhook", MessageDialogButton.OK);
            }
        }
    }
}
