/*
 * Backs a dialog that edits a clone of a notification webhook, held in a
 * NotificationWebhookWrapper, so the caller's instance is not touched by this class. Tenants move
 * between an available list and a selected list, each shown through a filtered default collection
 * view. LoadAsync builds four product tree view models at the same time for per-product
 * selections. Wrapper property changes run ValidateWebhookSettings, which rebuilds the "Webhook
 * Settings" errors and refreshes the OK command. OK copies the selected tenants and, in
 * per-product mode, the tree selections into the wrapper, then closes with a true dialog result.
 */
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
	public class WebhookEditorViewModel : ViewModelBase
	{
		public override string FeatureUsageKey => "WebhookEditor";

		/// <summary>
		/// Depends on step order: the wrapper must exist before AvailableMessagingSystems reads its
		/// MessagingSystem, and both tenant lists must be filled before their views and filters are
		/// attached.
		/// </summary>
		public WebhookEditorViewModel(NotificationWebhook notificationWebhook, ISubFormFactory subFormFactory, ICoreSettingsService coreSettingsService, IFeatureManagerService featureManagerService, IMessageDialogService messageDialogService, IValidationService validationService = null) : base(null)
		{
			_coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
			_subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
			_featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
			MessageDialogService = messageDialogService;
			ValidationService = validationService;
			// The flag is read once by blocking on the async call, so AllowWebhookScoping and
			// ResizeMode stay fixed while the dialog is open.
			AllowWebhookScoping = _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWebhookScoping).GetAwaiter().GetResult();
			NotificationWebhook = new NotificationWebhookWrapper(notificationWebhook.Clone(), validationService);

			// The legacy MSTeams webhook is offered only when the webhook already uses it. This keeps an existing
			// legacy setting selectable without offering it for new choices.
			AvailableMessagingSystems = Enum.GetValues(typeof(MessagingSystem))
				.Cast<MessagingSystem>()
				.Where(ms => ms != MessagingSystem.MSTeams || NotificationWebhook.MessagingSystem == MessagingSystem.MSTeams)
				.ToList();

			// AddTenant is enabled only while an available tenant is selected; the setters of both
			// selected-item properties re-query these commands.
			AddTenant = new DelegateCommand(AddTenantExecute, () => AvailableTenantsSelectedItem != null);
			RemoveTenant = new DelegateCommand(RemoveTenantExecute, RemoveTenantExecuteCanExecute);
			OkCommand = new DelegateCommand(OnOkExecute, CanOkExecute);
			CancelCommand = new DelegateCommand(() => DialogResult = false);

			// Every configured tenant is first placed in the available list, sorted by friendly
			// name, so the next loop can move the webhook's tenants across.
			List<Tenant> allTenants = _coreSettingsService.GetCoreSettings().IntuneTenants;
			foreach (Tenant tenant in allTenants.OrderBy(t => t.AuthenticationSettings.FriendlyName))
				AddTenantToAvailable(tenant);

			// The tenants come from the passed-in webhook, not from the clone, and are matched by
			// Id. A tenant missing from the core settings is still added to the selected list.
			foreach (Tenant tenant in notificationWebhook.Tenants.OrderBy(t => t.AuthenticationSettings.FriendlyName))
				AddTenantToSelected(tenant);

			// Setup filtering
			_availableTenantsView = CollectionViewSource.GetDefaultView(AvailableTenants);
			// The filter reads AvailableTenantsFilter, and its setter calls Refresh so the view
			// follows typed text.
			_availableTenantsView.Filter = AvailableTenantsFilterCheck;

			_selectedTenantsView = CollectionViewSource.GetDefaultView(SelectedTenants);
			_selectedTenantsView.Filter = SelectedTenantsFilterCheck;

			// Subscribe to wrapper property changes for real-time validation
			NotificationWebhook.PropertyChanged += Wrapper_PropertyChanged;

			// Initial validation
			ValidateWebhookSettings();
		}

		public ICommand AddTenant { get; }

		public ICommand CancelCommand { get; }

		public ICommand OkCommand { get; }

		public ICommand RemoveTenant { get; }

		public bool AllowWebhookScoping { get; }
		public ObservableCollection<Tenant> AvailableTenants { get; } = new ObservableCollection<Tenant>();

		public IReadOnlyList<MessagingSystem> AvailableMessagingSystems { get; }

		public string AvailableTenantsFilter
		{
			get => _availableTenantsFilter;
			set
			{
				// The view is refreshed only when SetProperty reports a change, so setting the
				// same text again does no work.
				if (SetProperty(ref _availableTenantsFilter, value))
					_availableTenantsView.Refresh();
			}
		}

		public Tenant AvailableTenantsSelectedItem
		{
			get => _availableTenantsSelectedItem;
			set
			{
				if (SetProperty(ref _availableTenantsSelectedItem, value))
					((DelegateCommand)AddTenant).RaiseCanExecuteChanged();
			}
		}

		public ProductTreeviewControlViewModel ConfigMgrAppsViewModel { get; private set; }

		/// <summary>
		/// Reads the core settings on each evaluation and is true only for two or more tenants.
		/// </summary>
		public bool HasMultipleTenants => _coreSettingsService.GetCoreSettings().IntuneTenants.Count > 1;

		public ProductTreeviewControlViewModel IntuneAppsViewModel { get; private set; }

		/// <summary>
		/// True when either Intune notification flag is on; Wrapper_PropertyChanged raises it when
		/// those flags change.
		/// </summary>
		public bool IntuneEnabled => NotificationWebhook.IncludeIntuneAppNotifications || NotificationWebhook.IncludeIntuneUpdateNotifications;

		public ProductTreeviewControlViewModel IntuneUpdatesViewModel { get; private set; }

		public NotificationWebhookWrapper NotificationWebhook { get; set; }

		public ResizeMode ResizeMode
		{
			get
			{
				if (!AllowWebhookScoping)
					return ResizeMode.NoResize;
				else
					return ResizeMode.CanResize;
			}
		}

		/// <summary>
		/// Picks the first enabled type in a fixed order: WSUS, ConfigMgr, Intune app, Intune
		/// update. With ConfigMgr and Intune app both on the result is ConfigMgrApp. With none on
		/// it falls back to WsusUpdate.
		/// </summary>
		public ProductType SelectedProductList
		{
			get
			{
				if (NotificationWebhook.IncludeUpdateNotifications)
					return ProductType.WsusUpdate;
				if (NotificationWebhook.IncludeConfigMgrNotifications)
					return ProductType.ConfigMgrApp;
				if (NotificationWebhook.IncludeIntuneAppNotifications)
					return ProductType.IntuneApp;
				if (NotificationWebhook.IncludeIntuneUpdateNotifications)
					return ProductType.IntuneUpdate;
				return ProductType.WsusUpdate;
			}
		}

		public string SelectedTenantsFilter
		{
			get => _selectedTenantsFilter;
			set
			{
				if (SetProperty(ref _selectedTenantsFilter, value))
					_selectedTenantsView.Refresh();
			}
		}

		public Tenant SelectedTenantsSelectedItem
		{
			get => _selectedTenantsSelectedItem;
			set
			{
				if (SetProperty(ref _selectedTenantsSelectedItem, value))
					((DelegateCommand)RemoveTenant).RaiseCanExecuteChanged();
			}
		}

		public ObservableCollection<Tenant> SelectedTenants { get; } = new ObservableCollection<Tenant>();
		public ProductTreeviewControlViewModel UpdatesViewModel { get; private set; }

		/// <summary>
		/// Gets whether there are Webhook validation errors
		/// </summary>
		public bool HasWebhookValidationErrors => _validationErrors.Any(e => e.Category == "Webhook Settings");

		/// <summary>
		/// Gets the Webhook validation errors message
		/// </summary>
		public string WebhookValidationErrors => GetValidationErrorsByCategory("Webhook Settings");

		/// <summary>
		/// Gets a summary of all validation errors
		/// </summary>
		public override string ValidationErrorSummary
		{
			// With no errors in any category it returns a fixed success sentence; otherwise the
			// base class builds the summary.
			get
			{
				if (_validationErrors.Count == 0)
					return "All webhook settings are configured correctly";

				return BuildValidationErrorSummary();
			}
		}

		/// <summary>
		/// In per-product mode OK needs all four tree view models. If LoadAsync failed they stay
		/// null, so OK stays disabled until per-product mode is turned off.
		/// </summary>
		private bool CanOkExecute()
		{
			bool hasPerProductSelections = !NotificationWebhook.PerProductNotifications ||
				(UpdatesViewModel != null && ConfigMgrAppsViewModel != null && IntuneAppsViewModel != null && IntuneUpdatesViewModel != null);
			return !IsLoading && !NotificationWebhook.HasErrors && !HasAnyValidationErrors && hasPerProductSelections;
		}

		/// <summary>
		/// All four factory calls start before any await, so they run at the same time and share
		/// _cancellationToken.
		/// </summary>
		public override async Task LoadAsync()
		{
			IsLoading = true;

			try
			{
				Task<ProductTreeviewControlViewModel> updateTask = _subFormFactory.CreateProductTreeviewControlViewModel(ProductType.WsusUpdate, NotificationWebhook.WsusProducts, _cancellationToken);
				Task<ProductTreeviewControlViewModel> configMgrTask = _subFormFactory.CreateProductTreeviewControlViewModel(ProductType.ConfigMgrApp, NotificationWebhook.ConfigMgrProducts, _cancellationToken);
				Task<ProductTreeviewControlViewModel> intuneAppTask = _subFormFactory.CreateProductTreeviewControlViewModel(ProductType.IntuneApp, NotificationWebhook.IntuneAppProducts, _cancellationToken);
				Task<ProductTreeviewControlViewModel> intuneUpdateTask = _subFormFactory.CreateProductTreeviewControlViewModel(ProductType.IntuneUpdate, NotificationWebhook.IntuneUpdateProducts, _cancellationToken);

				// If any task faults, WhenAll throws before the assignments below, so none of the
				// four properties is set, even from tasks that succeeded.
				await Task.WhenAll(updateTask, configMgrTask, intuneAppTask, intuneUpdateTask);

				// The tasks are already complete here, so each await only takes its result.
				UpdatesViewModel = await updateTask;
				ConfigMgrAppsViewModel = await configMgrTask;
				IntuneAppsViewModel = await intuneAppTask;
				IntuneUpdatesViewModel = await intuneUpdateTask;

				RaisePropertyChanged(nameof(UpdatesViewModel));
				RaisePropertyChanged(nameof(ConfigMgrAppsViewModel));
				RaisePropertyChanged(nameof(IntuneAppsViewModel));
				RaisePropertyChanged(nameof(IntuneUpdatesViewModel));
			}
			catch (Exception ex)
			{
				IsLoading = false;
				MessageDialogService?.ShowError($"Failed to load product data: {ex.Message}", "Load Error");
			}
			finally
			{
				// Runs on success and failure, clearing the loading state and re-querying OK,
				// whose CanExecute depends on IsLoading and the four view models.
				IsLoading = false;
				((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
			}
		}

		private void AddTenantExecute() => AddTenantToSelected(AvailableTenantsSelectedItem);

		/// <summary>
		/// Moves a tenant back to the available list and keeps a nearby selected item selected.
		/// Example: selected [A,B,C], removing B (index 1) leaves [A,C] and selects index min(1,1),
		/// C; removing C (index 2) leaves [A,B] and selects index min(2,1), B.
		/// </summary>
		private void AddTenantToAvailable(Tenant tenant)
		{
			int oldIndex = 0;
			if (SelectedTenants.Any(t => t.Id == tenant.Id))
			{
				// IndexOf compares instances while the match above uses Id, so it can return -1;
				// Math.Max below clamps that to 0.
				oldIndex = SelectedTenants.IndexOf(tenant);
				SelectedTenants.Remove(SelectedTenants.FirstOrDefault(t => t.Id == tenant.Id));
			}

			// The tenant is appended at the end, not at its name-sorted position.
			AvailableTenants.Add(tenant);

			SelectedTenantsSelectedItem = SelectedTenants.Any() ? SelectedTenants[Math.Min(Math.Max(oldIndex, 0), SelectedTenants.Count - 1)] : null;
			// Selects the tenant just moved, so it can be added back at once.
			AvailableTenantsSelectedItem = AvailableTenants.FirstOrDefault(t => t.Id == tenant.Id);

			((DelegateCommand)AddTenant).RaiseCanExecuteChanged();
			((DelegateCommand)RemoveTenant).RaiseCanExecuteChanged();
		}

		/// <summary>
		/// Mirror of AddTenantToAvailable, moving a tenant to the selected list with the same
		/// neighbour-selection rule. In the constructor it also takes the webhook's tenants out of
		/// the list filled by the first loop.
		/// </summary>
		private void AddTenantToSelected(Tenant tenant)
		{
			int oldIndex = 0;
			if (AvailableTenants.Any(t => t.Id == tenant.Id))
			{
				oldIndex = AvailableTenants.IndexOf(tenant);
				AvailableTenants.Remove(AvailableTenants.FirstOrDefault(t => t.Id == tenant.Id));
			}

			SelectedTenants.Add(tenant);

			SelectedTenantsSelectedItem = SelectedTenants.FirstOrDefault(t => t.Id == tenant.Id);
			// Keeps the next available tenant selected so AddTenant stays usable for repeated
			// adds, and leaves it null when the list is empty.
			AvailableTenantsSelectedItem = AvailableTenants.Any() ? AvailableTenants[Math.Min(Math.Max(oldIndex, 0), AvailableTenants.Count - 1)] : null;

			((DelegateCommand)AddTenant).RaiseCanExecuteChanged();
			((DelegateCommand)RemoveTenant).RaiseCanExecuteChanged();
		}

		/// <summary>
		/// Case-insensitive substring match on the friendly name, made by lower-casing both sides.
		/// A blank or whitespace filter shows every tenant.
		/// </summary>
		private bool AvailableTenantsFilterCheck(object obj)
		{
			Tenant tenant = obj as Tenant;
			return string.IsNullOrWhiteSpace(AvailableTenantsFilter) || (tenant.AuthenticationSettings.FriendlyName.ToLower().Contains(AvailableTenantsFilter.ToLower()));
		}

		/// <summary>
		/// Clears all five lists before refilling them, so product lists end up empty when
		/// per-product mode is off. Tenants keep the order of the selected list.
		/// </summary>
		private void OnOkExecute()
		{
			NotificationWebhook.Tenants.Clear();
			NotificationWebhook.WsusProducts.Clear();
			NotificationWebhook.ConfigMgrProducts.Clear();
			NotificationWebhook.IntuneAppProducts.Clear();
			NotificationWebhook.IntuneUpdateProducts.Clear();

			NotificationWebhook.Tenants.AddRange(SelectedTenants);
			if (NotificationWebhook.PerProductNotifications)
			{
				// The null checks let OK complete even without a tree model; CanOkExecute already
				// demands all four in per-product mode.
				if (UpdatesViewModel != null)
					NotificationWebhook.WsusProducts.AddRange(UpdatesViewModel.SelectedProducts);
				if (ConfigMgrAppsViewModel != null)
					NotificationWebhook.ConfigMgrProducts.AddRange(ConfigMgrAppsViewModel.SelectedProducts);
				if (IntuneAppsViewModel != null)
					NotificationWebhook.IntuneAppProducts.AddRange(IntuneAppsViewModel.SelectedProducts);
				if (IntuneUpdatesViewModel != null)
					NotificationWebhook.IntuneUpdateProducts.AddRange(IntuneUpdatesViewModel.SelectedProducts);
			}

			DialogResult = true;
		}

		/// <summary>
		/// Reuses AddTenantToAvailable with the selected list's current item; the command is
		/// enabled only while that item is not null.
		/// </summary>
		private void RemoveTenantExecute() => AddTenantToAvailable(SelectedTenantsSelectedItem);
		private bool RemoveTenantExecuteCanExecute() => SelectedTenantsSelectedItem != null;
		private readonly ICoreSettingsService _coreSettingsService;
		/// <summary>
		/// The default view is shared by every control bound to AvailableTenants, so the filter
		/// applies to all of them.
		/// </summary>
		private readonly ICollectionView _availableTenantsView;
		private string _availableTenantsFilter;
		private Tenant _availableTenantsSelectedItem;
		private readonly ISubFormFactory _subFormFactory;
		private readonly IFeatureManagerService _featureManagerService;
		private readonly ICollectionView _selectedTenantsView;
		private string _selectedTenantsFilter;
		private Tenant _selectedTenantsSelectedItem;

		/// <summary>
		/// Same matching rule as AvailableTenantsFilterCheck, applied to the selected list.
		/// </summary>
		private bool SelectedTenantsFilterCheck(object obj)
		{
			Tenant tenant = obj as Tenant;
			return string.IsNullOrWhiteSpace(SelectedTenantsFilter) || (tenant.AuthenticationSettings.FriendlyName.ToLower().Contains(SelectedTenantsFilter.ToLower()));
		}

		/// <summary>
		/// Handler for wrapper property changes - triggers validation
		/// </summary>
		private void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Only the properties listed below trigger work; changes to any other wrapper property
			// are ignored here.
			switch (e.PropertyName)
			{
				case nameof(NotificationWebhookWrapper.Label):
				case nameof(NotificationWebhookWrapper.WebHook):
					ValidateWebhookSettings();
					break;

				// These flags take part in the notification-type rule, and the two Intune flags
				// also change IntuneEnabled and SelectedProductList.
				case nameof(NotificationWebhookWrapper.IncludeAlertNotifications):
				case nameof(NotificationWebhookWrapper.IncludeIntuneAppNotifications):
				case nameof(NotificationWebhookWrapper.IncludeIntuneUpdateNotifications):
					RaisePropertyChanged(nameof(IntuneEnabled));
					RaisePropertyChanged(nameof(SelectedProductList));
					ValidateWebhookSettings();
					break;

				case nameof(NotificationWebhookWrapper.IncludeConfigMgrNotifications):
				case nameof(NotificationWebhookWrapper.IncludeUpdateNotifications):
					RaisePropertyChanged(nameof(SelectedProductList));
					ValidateWebhookSettings();
					break;

				// Re-validating on the wrapper's own HasErrors keeps the OK state in step with
				// errors the wrapper reports.
				case nameof(NotificationWebhookWrapper.HasErrors):
					ValidateWebhookSettings();
					break;
			}
		}

		/// <summary>
		/// Validates all webhook settings and updates validation errors
		/// </summary>
		private void ValidateWebhookSettings()
		{
			// The whole category is rebuilt on every run, so an error fixed since the last run
			// disappears even if no branch below removes it.
			ClearValidationErrorsByCategory("Webhook Settings");

			// Validate webhook name (required)
			if (string.IsNullOrWhiteSpace(NotificationWebhook.Label))
			{
				// Empty or whitespace names go through the required-field check.
				ValidateAndUpdateRequired("Webhook Settings", "Webhook Name", nameof(NotificationWebhook.Label), "Name", NotificationWebhook.Label);
			}
			else if (string.Equals(NotificationWebhook.Label, NotificationWebhookWrapper.defaultLabel, System.StringComparison.OrdinalIgnoreCase))
			{
				// A name equal to the wrapper's default label, ignoring case, counts as not yet
				// chosen.
				ValidateAndUpdateError("Webhook Settings", "Webhook Name", nameof(NotificationWebhook.Label), "Name", "Please specify a name for the notification webhook");
			}
			else
			{
				RemoveValidationError("Webhook Settings|Webhook name|Label");
			}

			// Validate webhook URL format using ValidationService
			string urlError = NotificationWebhook.IsWebHookMasked ? null : ValidationService?.ValidateUrl(NotificationWebhook.WebHook, allowEmpty: true);
			ValidateAndUpdateError("Webhook Settings", "Webhook URL", nameof(NotificationWebhook.WebHook), "URL", urlError);

			// Validate at least one notification type is selected
			bool hasNotificationTypes = NotificationWebhook.IncludeAlertNotifications ||
										NotificationWebhook.IncludeUpdateNotifications ||
										NotificationWebhook.IncludeConfigMgrNotifications ||
										NotificationWebhook.IncludeIntuneAppNotifications ||
										NotificationWebhook.IncludeIntuneUpdateNotifications;
			// Passes when any one of the five notification flags is on.
			if (!hasNotificationTypes)
			{
				ValidateAndUpdateError("Webhook Settings", "Notification Types", nameof(NotificationWebhook.IncludeAlertNotifications), "Notification Types", "Please enable at least one notification type");
			}
			else
			{
				RemoveValidationError("Webhook Settings|Notification Types|IncludeAlertNotifications");
			}

			// Raised after all checks, so bindings see the finished error set before the OK
			// command is refreshed.
			RaisePropertyChanged(nameof(HasWebhookValidationErrors));
			RaisePropertyChanged(nameof(WebhookValidationErrors));
			RaisePropertyChanged(nameof(HasAnyValidationErrors));
			RaisePropertyChanged(nameof(ValidationErrorSummary));
			UpdateCommandStates(OkCommand);
		}

		/// <summary>
		/// Clears all validation errors of the given category
		/// </summary>
		private void ClearValidationErrorsByCategory(string category)
		{
			// Remove validation errors for this category
			List<ValidationError> toRemove = _validationErrors.Where(e => e.Category == category).ToList();
			// The matches were copied to a list first, so removal does not run while the query is
			// still enumerating _validationErrors.
			foreach (ValidationError error in toRemove)
			{
				_validationErrors.Remove(error);
			}
		}
	}
}
