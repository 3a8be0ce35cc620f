using System;
using System.Globalization;
using System.Threading.Tasks;
using System.Windows.Input;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using AlroRex.Factories;
using AlroRex.Events;
using CalteVan.UIResources;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Licensing;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel
{
	public class LicenseInformationViewModel : ViewModelBase
	{
		#region Private Fields

		private readonly ICoreSettingsService _coreSettingsService;
		private readonly ILicenseService _licenseService;
		private readonly IRegistry _registryProvider;
		private readonly ISyncScheduleService _syncScheduleService;
		private readonly AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient _syncStatusClient;
		private string _nextSyncDateIsoFromService;
		// True once the service reported no next sync -- the authoritative answer. False while
		// nothing has answered yet, so only then may the schedule service's date be shown as a fallback.
		private bool _serviceReportedNoNextSync;
		// Incremented before published counts are updated. If another refresh starts while
		// license refresh work is in flight, the older refresh's counts must not overwrite it.
		private int _usageStatisticsRefreshGeneration;
		// Ordered stale-response guard for the authoritative next-sync display.
		private readonly object _usageStatisticsRefreshLock = new object();
		// Incremented before every next-sync refresh and on every schedule change. A refresh
		// that is stale by the time it completes skips only the next-sync write; its counts still apply.
		private int _nextSyncRefreshGeneration;
		private string _deviceCount;
		private string _expirationDate;
		private bool _isLimitedTrialMode;
		private bool _isSuspended;
		private bool _isTrialCatalogAvailable;
		private string _lastSyncDate = "N/A";
		// Raw UTC ISO LastSync value from the SyncCompleted event. Used as an early-update so the
		// displayed value changes in the same tick as sync-completed, before the service round trip
		// updates the authoritative state.
		private string _lastSyncDateIsoFromEvent;
		private string _licensedTo;
		private LicenseValidationFailureTypes _licenseFailedReason;
		private string _licenseKey;
		private string _licenseStatusText;
		private string _nextSync = "N/A";
		private string _publishedAppCount = "0";
		private string _publishedCveCount = "0";
		private string _publishedUpdateCount = "0";
		private string _storedLicenseKey;
		private string _subscriptionLevel;
		private string _totalSyncs = "0";
		private bool _useTrialCatalog;
		private bool _validateButtonEnabled;
		private bool _isValidating;
		// Snapshot of the license-relevant settings (license key + trial-catalog toggle) as
		// last read from ICoreSettingsService. Used by ReloadFromSettingsAsync to decide whether
		// a CoreSettingsSavedEvent actually changed the license state and therefore warrants
		// forcing a license refresh.
		private string _lastKnownSettingsLicenseKey;
		private bool _lastKnownSettingsUseTrialCatalog;
		private bool _hasLicenseSettingsSnapshot;

		// Post-sync refresh: wait RegistrySettleDelay so the sync engine's final writes have landed,
		// read the sync status from the service, then reload the license information at each
		// cumulative offset (from the sync's end) in ServerRefreshDelays.
		private static readonly TimeSpan RegistrySettleDelay = TimeSpan.FromSeconds(3);

		private static readonly TimeSpan[] ServerRefreshDelays = new[]
		{
			TimeSpan.FromSeconds(10),
			TimeSpan.FromSeconds(30),
			TimeSpan.FromSeconds(60),
		};
		#endregion

		#region Public Properties

		// Documentation linked from the Suspended Access banner (new-tab click in the view).
		public Uri LicenseDocumentationUri { get; } =
			new Uri("https://docs.example/ui-docs-suspended-license", UriKind.Absolute);

		public LicenseInformationViewModel()
			: base(null)
		{
		}

		public LicenseInformationViewModel(
			ILicenseService licenseService,
			ICoreSettingsService coreSettingsService,
			IRegistry registryProvider,
			IMessageDialogService messageDialogService,
			IEventAggregator eventAggregator,
			ISyncScheduleService syncScheduleService = null,
			AlroRex.ConfigApi.Client.Interfaces.ISyncStatusClient syncStatusClient = null,
			ILoggerFactory loggerFactory = null)
			: base(loggerFactory)
		{
			_licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
			_coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
			_registryProvider = registryProvider ?? throw new ArgumentNullException(nameof(registryProvider));
			MessageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
			// Both are optional. Without the schedule service there is no next-sync fallback;
			// without the status client FetchSyncStatusAsync always returns null.
			_syncScheduleService = syncScheduleService;
			_syncStatusClient = syncStatusClient;
			EventAggregator = eventAggregator;

			ValidateLicenseCommand = new DelegateCommand(
				async () => await ValidateLicenseAsync(),
				() => ValidateButtonEnabled && !_isValidating);

			UseTrialCatalogChangedCommand = new DelegateCommand(OnUseTrialCatalogChanged);

			// Subscribe to CoreSettings changes to update license information
			SubscribeToEvent<CoreSettingsSavedEvent>(async (_) => await ReloadFromSettingsAsync());

			// Post-sync: pull the fresh LastSync / counts / NextSync. A completed sync also re-syncs
			// the licensing cache, so the license fields and app counts can change with it -- see
			// OnSyncCompletedAsync, which must update the admin's view without making them navigate away.
			SubscribeToEvent<SyncCompleted>(async e => await OnSyncCompletedAsync(e));

			// A schedule change publishes the new next sync; show it here.
			SubscribeToEvent<ScheduleChangedEvent>(OnScheduleChanged);

			// A recalculated schedule carries its next sync as an ISO value; it is shown the same way.
			SubscribeToEvent<SyncScheduleRecalculated>(OnScheduleRecalculated);

			// Load the license information right away.
			LoadLicenseInformationAsync();
		}
		#endregion

		#region UI Property Implementation

		public string DeviceCount
		{
			get => _deviceCount;
			set => SetProperty(ref _deviceCount, value);
		}

		public string ExpirationDate
		{
			get => _expirationDate;
			set => SetProperty(ref _expirationDate, value);
		}

		public bool IsLimitedTrialMode
		{
			get => _isLimitedTrialMode;
			set => SetProperty(ref _isLimitedTrialMode, value);
		}

		public bool IsSuspended
		{
			get => _isSuspended;
			set => SetProperty(ref _isSuspended, value);
		}

		public bool IsTrialCatalogAvailable
		{
			// An empty key always makes the trial catalog available, whatever the backing field
			// says. The LicenseKey setter raises this property for that reason.
			get => _isTrialCatalogAvailable || string.IsNullOrEmpty(LicenseKey);
			set => SetProperty(ref _isTrialCatalogAvailable, value);
		}

		public string LastSyncDate
		{
			get => _lastSyncDate;
			set => SetProperty(ref _lastSyncDate, value);
		}

		public string LicensedTo
		{
			get => _licensedTo;
			set => SetProperty(ref _licensedTo, value);
		}

		public LicenseValidationFailureTypes LicenseFailedReason
		{
			get => _licenseFailedReason;
			set => SetProperty(ref _licenseFailedReason, value);
		}

		public string LicenseKey
		{
			get => _licenseKey;
			set
			{
				if (SetProperty(ref _licenseKey, value))
				{
					// Enable validate button when license key is entered
					ValidateButtonEnabled = !string.IsNullOrWhiteSpace(value);
					// Update trial catalog availability
					RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
					PublishSettingsChanged();
				}
			}
		}
		public string LicenseStatusText
		{
			get => _licenseStatusText;
			set => SetProperty(ref _licenseStatusText, value);
		}

		public string NextSync
		{
			get => _nextSync;
			set => SetProperty(ref _nextSync, value);
		}

		public string PublishedAppCount
		{
			get => _publishedAppCount;
			set => SetProperty(ref _publishedAppCount, value);
		}

		public string PublishedCveCount
		{
			get => _publishedCveCount;
			set => SetProperty(ref _publishedCveCount, value);
		}

		public string PublishedUpdateCount
		{
			get => _publishedUpdateCount;
			set => SetProperty(ref _publishedUpdateCount, value);
		}

		public string SubscriptionLevel
		{
			get => _subscriptionLevel;
			set => SetProperty(ref _subscriptionLevel, value);
		}

		public string TotalSyncs
		{
			get => _totalSyncs;
			set => SetProperty(ref _totalSyncs, value);
		}

		public bool UseTrialCatalog
		{
			get => _useTrialCatalog;
			set
			{
				if (SetProperty(ref _useTrialCatalog, value))
				{
					PublishSettingsChanged();
				}
			}
		}

		public ICommand UseTrialCatalogChangedCommand { get; set; }

		public bool ValidateButtonEnabled
		{
			get => _validateButtonEnabled;
			set
			{
				if (SetProperty(ref _validateButtonEnabled, value))
				{
					((DelegateCommand)ValidateLicenseCommand).RaiseCanExecuteChanged();
				}
			}
		}

		public ICommand ValidateLicenseCommand { get; }

		#endregion

		#region Public Methods

		/// <summary>
		/// These writes bypass the refresh-generation guard, so a refresh already in flight can
		/// still overwrite them.
		/// </summary>
		public void ClearUsageStatistics()
		{
			PublishedAppCount = "0";
			PublishedUpdateCount = "0";
			PublishedCveCount = "0";
			LastSyncDate = "N/A";
			NextSync = "N/A";
			TotalSyncs = "0";
		}

		// Returns true when the license-relevant portion of the service-side settings differs
		// from the snapshot captured by the most recent LoadLicenseInformationAsync. A cosmetic
		// save leaves the license untouched and needs no forced license refresh.
		private bool HasLicenseRelevantSettingsChanged()
		{
			// Before the first load there is nothing to compare against, so no forced refresh is
			// made.
			if (!_hasLicenseSettingsSnapshot)
			{
				return false;
			}

			var current = _coreSettingsService.GetCoreSettings();
			var currentLicenseKey = current?.LicenseKey;
			var currentUseTrialCatalog = current?.UseTrialCatalog ?? false;

			// A null key on both sides compares equal. A missing settings object counts as trial
			// catalog off.
			return !string.Equals(_lastKnownSettingsLicenseKey, currentLicenseKey, StringComparison.Ordinal)
				|| _lastKnownSettingsUseTrialCatalog != currentUseTrialCatalog;
		}

		public override async Task ReloadFromSettingsAsync()
		{
			// Don't clobber in-flight validation state
			if (_isValidating)
			{
				return;
			}

			// If the license-relevant settings actually changed since the last refresh (e.g. user
			// just saved a new license key or toggled trial catalog), force the license service to
			// refresh before reloading, otherwise the stale license is shown.
			if (HasLicenseRelevantSettingsChanged())
			{
				try
				{
					await _licenseService.ForceRefreshLicense();
					EventAggregator.Publish(new FeaturesRefreshedEvent(true));
				}
				catch (Exception ex)
				{
					_uiLogger?.LogException("while force-refreshing license after a license-relevant settings save", ex);
				}
			}
			await LoadLicenseInformationAsync();
		}

		public async Task LoadLicenseInformationAsync()
		{
			// Both generations are claimed before the first await. Any refresh started after this
			// one supersedes it, even if this one finishes last.
			int usageStatisticsRefreshGeneration = BeginUsageStatisticsRefresh(out int nextSyncRefreshGeneration);
			try
			{
				// Reset trial catalog flag
				_isTrialCatalogAvailable = false;

				// Load checkbox state from service-specific settings
				var serviceSettings = _coreSettingsService.GetCoreSettings();
				_lastKnownSettingsLicenseKey = serviceSettings?.LicenseKey;
				_lastKnownSettingsUseTrialCatalog = serviceSettings?.UseTrialCatalog ?? false;
				_hasLicenseSettingsSnapshot = true;
				// This marker string is what SetSettings writes as the key in trial mode. The two
				// literals must stay identical, or a saved trial is read back as an ordinary key.
				bool isTrialMode = serviceSettings.LicenseKey == "Limited Trial Mode Activated";

				if (isTrialMode)
				{
					_storedLicenseKey = string.Empty;
					// The backing field is written directly, not through the setter. Loading must
					// not publish a settings change or toggle the validate button; the change
					// notification is raised by hand below.
					_licenseKey = string.Empty;
					_isTrialCatalogAvailable = true;
					_useTrialCatalog = true;
				}
				else
				{
					_storedLicenseKey = serviceSettings.LicenseKey;
					_licenseKey = serviceSettings.LicenseKey;
					_useTrialCatalog = serviceSettings.UseTrialCatalog;
				}

				// Update UI properties
				RaisePropertyChanged(nameof(LicenseKey));
				RaisePropertyChanged(nameof(UseTrialCatalog));

				// Get license information
				var license = await _licenseService.GetLicense();

				// Load usage statistics
				await LoadUsageStatisticsAsync(license, usageStatisticsRefreshGeneration, nextSyncRefreshGeneration);

				// Update UI on the UI thread.
				if (UseTrialCatalog)
				{
					LicenseStatusText = "Trial mode enabled";
					// The same flag combination is set by the trial branch of
					// OnUseTrialCatalogChanged; keep the two alike.
					LicenseFailedReason = LicenseValidationFailureTypes.IsTrial;
					SubscriptionLevel = "Trial";
					ExpirationDate = string.Empty;
					DeviceCount = string.Empty;
					LicensedTo = string.Empty;
					IsLimitedTrialMode = true;
					IsSuspended = false;
					ValidateButtonEnabled = false;
					_isTrialCatalogAvailable = true;
					RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
				}
				else if (string.IsNullOrWhiteSpace(_storedLicenseKey))
				{
					LicenseStatusText = "No license key entered, unable to show subscription status information.";
					LicenseFailedReason = LicenseValidationFailureTypes.Invalid_ID;
					SubscriptionLevel = string.Empty;
					ExpirationDate = string.Empty;
					DeviceCount = string.Empty;
					LicensedTo = string.Empty;
					IsLimitedTrialMode = false;
					IsSuspended = false;
					ValidateButtonEnabled = false;
					_isTrialCatalogAvailable = true;
					RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
				}
				else
				{
					ValidateButtonEnabled = true;

					if (license == null || !license.IsActive || !license.HasValidID)
					{
						// Determine why the license isn't active
						// Handle nullable properties safely
						var isSuspended = license?.SuspendedState == 1;
						// A null license is reported as a validation error.
						var failureReason = license?.FailedReason ?? LicenseValidationFailureTypes.Unknown;

						// Check if the failure is due to invalid license or expired license:
						// a validation failure with no bits set other than the validation ones.
						var invalidLicenseCheckMask = LicenseValidationFailureTypes.InvalidOrExpired;
						// Example: Expired alone, or Invalid_ID with Expired, counts as invalid or
						// expired. Any bit outside those two makes the masked result differ from
						// None, and the general branch below is used instead.
						bool isInvalidOrExpired = failureReason != LicenseValidationFailureTypes.None &&
												  (failureReason & LicenseValidationFailureTypes.InvalidOrExpired) != 0 &&
												  (failureReason & ~(invalidLicenseCheckMask)) == LicenseValidationFailureTypes.None;

						// Suspension takes precedence over an invalid or expired reason.
						if (isSuspended)
						{
							LicenseStatusText = "License is suspended";
							LicenseFailedReason = LicenseValidationFailureTypes.Suspended;
						}
						else if (isInvalidOrExpired)
						{
							LicenseStatusText = "Invalid or expired license";
							LicenseFailedReason = LicenseValidationFailureTypes.InvalidOrExpired;
						}
						else
						{
							// When the license is null, failureReason is Unknown,
							// so GetStatusDescription is only reached with a non-null license.
							LicenseStatusText = failureReason == LicenseValidationFailureTypes.Unknown ? "Error loading license information" : license.GetStatusDescription();
							LicenseFailedReason = failureReason;
						}

						_uiLogger?.LogDebug($"License inactive/invalid. IsActive={license?.IsActive}, HasValidID={license?.HasValidID}, SuspendedState={license?.SuspendedState}, LicenseFailedReason={LicenseFailedReason}");

						SubscriptionLevel = string.Empty;
						ExpirationDate = string.Empty;
						DeviceCount = string.Empty;
						LicensedTo = string.Empty;
						IsLimitedTrialMode = false;
						IsSuspended = isSuspended;
						RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
					}
					else
					{
						// Underscores in the enum name become spaces, for example A_B is shown as
						// "A B".
						SubscriptionLevel = license.SubscriptionLevel.ToString().Replace("_", " ");

						// Handle expiration date and days remaining
						var expirationDate = license.ExpirationDate;
						var daysRemaining = license.RemainingDays;

						// Example: RemainingDays -1 gives "<date> | Expired", 12 gives "<date> |
						// 12 days".
						if (daysRemaining < 0)
						{
							ExpirationDate = $"{expirationDate.ToShortDateString()} | Expired";
						}
						else
						{
							ExpirationDate = $"{expirationDate.ToShortDateString()} | {daysRemaining} days";
						}

						// Zero or a negative count is shown as "Unlimited". A positive count gets
						// group separators, for example 1500 becomes "1,500" in en-US.
						if (license.DevicesCount > 0)
						{
							DeviceCount = license.DevicesCount.ToString("N0");
						}
						else
						{
							DeviceCount = "Unlimited";
						}

						LicensedTo = !string.IsNullOrWhiteSpace(license.CompanyName) ? license.CompanyName : "Not specified";
						IsLimitedTrialMode = license.IsLimitedTrial;

						// Handle suspended state
						IsSuspended = license.SuspendedState == 1;
						if (IsLimitedTrialMode && UseTrialCatalog)
						{
							_isTrialCatalogAvailable = true;
						}

						// Handle suspended state check first (regardless of expiration)
						if (IsSuspended)
						{
							LicenseStatusText = "License is suspended";
							LicenseFailedReason = LicenseValidationFailureTypes.Suspended;
						}
						else if (daysRemaining < 0)
						{
							LicenseStatusText = "License has expired";
							LicenseFailedReason = LicenseValidationFailureTypes.Expired;
						}
						// Determine status based on remaining days
						else if (daysRemaining <= 30)
						{
							LicenseStatusText = $"License expires in {daysRemaining} days";
							LicenseFailedReason = LicenseValidationFailureTypes.DaysRemaining;
						}
						else
						{
							LicenseStatusText = "License is active";
							LicenseFailedReason = LicenseValidationFailureTypes.None;
						}

						RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
						license = null;
					}
				}
			}
			catch (Exception ex)
			{
				_uiLogger?.LogException("while loading license information and usage statistics", ex);

				LicenseStatusText = "Error loading license information";
				LicenseFailedReason = LicenseValidationFailureTypes.Unknown;

				// Clear error information in UI.
				SubscriptionLevel = string.Empty;
				ExpirationDate = string.Empty;
				DeviceCount = string.Empty;
				LicensedTo = string.Empty;
				IsLimitedTrialMode = false;
				IsSuspended = false;
				// Even the error path goes through the generation guard, so a failed older load
				// cannot clear figures a newer load has already set.
				TryApplyUsageStatisticsRefresh(usageStatisticsRefreshGeneration, nextSyncRefreshGeneration,
					ClearUsageStatisticsExceptNextSync,
					() => NextSync = "N/A");
				RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
			}
		}

		public void SetSettings(CoreSettings settings)
		{
			if (settings == null) throw new ArgumentNullException(nameof(settings));

			settings.LicenseKey = UseTrialCatalog ? "Limited Trial Mode Activated" : LicenseKey;
			settings.UseTrialCatalog = UseTrialCatalog;
		}

		public async Task SetupLicense()
		{
			try
			{
				// Show loading indicator
				IsLoading = true;

				await LoadLicenseInformationAsync().ConfigureAwait(false);

				_uiLogger?.LogInformation("License information and usage statistics initialized successfully.");
			}
			catch (Exception ex)
			{
				_uiLogger?.LogException("while initializing license information and usage statistics", ex);

				LicenseStatusText = "Error initializing license information";
				LicenseFailedReason = LicenseValidationFailureTypes.Unknown;
				ClearUsageStatistics();
			}
			finally
			{
				// Hide loading indicator
				IsLoading = false;
			}
		}

		public async Task SetupUsageStatistics()
		{
			int nextSyncRefreshGeneration;
			int usageStatisticsRefreshGeneration = BeginUsageStatisticsRefresh(out nextSyncRefreshGeneration);
			try
			{
				// With the parameterless constructor these services stay null. The page then shows
				// zeroed figures instead of throwing.
				if (_licenseService == null || _registryProvider == null)
				{
					TryApplyUsageStatisticsRefresh(usageStatisticsRefreshGeneration, nextSyncRefreshGeneration,
						() => UpdateUsageStatisticsExceptNextSync(
							publishedAppCount: "0",
							publishedUpdateCount: "0",
							publishedCveCount: "0",
							lastSyncDate: "N/A",
							totalSyncs: "0"),
						() => NextSync = "N/A");
					return;
				}

				var license = await _licenseService.GetLicense().ConfigureAwait(false);
				await LoadUsageStatisticsAsync(license, usageStatisticsRefreshGeneration, nextSyncRefreshGeneration).ConfigureAwait(false);

				_uiLogger?.LogInformation("Usage statistics loaded successfully.");
			}
			catch (Exception ex)
			{
				_uiLogger?.LogException("while loading usage statistics", ex);
				TryApplyUsageStatisticsRefresh(usageStatisticsRefreshGeneration, nextSyncRefreshGeneration,
					ClearUsageStatisticsExceptNextSync,
					() => NextSync = "N/A");
			}
		}

		/// <summary>
		/// Updates usage statistics display with the given values
		/// </summary>
		/// <param name="publishedAppCount">Published application count</param>
		/// <param name="publishedUpdateCount">Published update count</param>
		/// <param name="publishedCveCount">Published CVE count</param>
		/// <param name="lastSyncDate">Last sync date</param>
		/// <param name="nextSync">Next sync date</param>
		/// <param name="totalSyncs">Total sync count</param>
		public void UpdateUsageStatistics(string publishedAppCount, string publishedUpdateCount, string publishedCveCount, string lastSyncDate, string nextSync, string totalSyncs)
		{
			PublishedAppCount = publishedAppCount ?? "0";
			PublishedUpdateCount = publishedUpdateCount ?? "0";
			PublishedCveCount = publishedCveCount ?? "0";
			LastSyncDate = lastSyncDate ?? "N/A";
			NextSync = nextSync ?? "N/A";
			TotalSyncs = totalSyncs ?? "0";
		}

		// Shows the next sync published with a schedule change. Invalidates any in-flight
		// next-sync refresh, so a slower refresh that started before this publish cannot apply
		// its own (possibly different) next-sync value after it. The lock makes the bump and
		// assignment atomic.
		private void OnScheduleChanged(ScheduleChangedEvent e)
		{
			lock (_usageStatisticsRefreshLock)
			{
				// Bumping here makes every refresh that started earlier skip its next-sync write.
				// The value set below then stays until a newer refresh or schedule change replaces
				// it.
				_nextSyncRefreshGeneration++;
				// Set even when null: a null NextSync means there is no next sync to show,
				// and no stale service value may be left behind.
				_nextSyncDateIsoFromService = e.NextSync?.ToString("s", CultureInfo.InvariantCulture);
				// The publisher's NextSync value is the authoritative answer.
				_serviceReportedNoNextSync = !e.NextSync.HasValue;
				NextSync = e.NextSync != null ? e.NextSync.Value.ToString("g", CultureInfo.CurrentCulture) : "N/A";
			}
		}

		private void OnScheduleRecalculated(SyncScheduleRecalculated e)
		{
			DateTime t;
			DateTime? parsed = DateTime.TryParse(e?.NextSyncDateIso, CultureInfo.InvariantCulture,
				DateTimeStyles.None, out t) ? (DateTime?)t : null;
			// A value that does not parse becomes null. It is then handled as "no next sync": the
			// label shows N/A, and the schedule-service fallback is suppressed until the service
			// reports a date.
			InvokeOnUIThread(() => OnScheduleChanged(new ScheduleChangedEvent { NextSync = parsed }));
		}

		/// <summary>
		/// SyncCompleted handler. Keeps this page current without a navigation away and back:
		/// shows the event's last sync at once, pulls the sync status from the service after a
		/// settle delay, then reloads the license information and usage data at each of the
		/// server refresh offsets.
		/// </summary>
		private async Task OnSyncCompletedAsync(SyncCompleted e)
		{
			try
			{
				// Showing the Last Sync value from the event rides in on the sync thread and beats
				// any service roundtrip by seconds.
				if (!string.IsNullOrWhiteSpace(e?.LastSyncDateIso))
				{
					// Kept as the fallback for later reads when the service returns no last sync.
					_lastSyncDateIsoFromEvent = e.LastSyncDateIso;
					string display = FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
					// A null display ("N/A" or empty) keeps the current label.
					if (display != null) LastSyncDate = display;
				}

				// Bounded settle so the sync engine's final writes have landed before the first
				// read, then pull last sync / the authoritative next-sync from the service.
				await Task.Delay(RegistrySettleDelay).ConfigureAwait(false);
				await RefreshSyncStatusFromServiceAsync().ConfigureAwait(false);

				// Each wait is measured against the offsets already waited, starting from the
				// settle delay. With 3s settle and offsets 10/30/60 the waits are 7s, 20s and 30s,
				// so reloads come about 10, 30 and 60 seconds after the event. Time spent in the
				// status read and in each reload is not counted, so the real times drift later. An
				// offset at or below the time already waited gives no delay.
				TimeSpan waitedSoFar = RegistrySettleDelay;
				foreach (var cumulativeDelay in ServerRefreshDelays)
				{
					var wait = cumulativeDelay - waitedSoFar;
					if (wait > TimeSpan.Zero)
					{
						await Task.Delay(wait).ConfigureAwait(false);
					}

					await LoadLicenseInformationAsync().ConfigureAwait(false);

					waitedSoFar = cumulativeDelay;
				}
			}
			catch (Exception ex)
			{
				// Any exception ends the remaining scheduled reloads for this sync.
				_uiLogger?.LogWarning($"Error during post-sync refresh: {ex.Message}");
			}
		}
		/// <summary>
		/// Pulls the service's sync timestamps via its config API. Last sync falls back to the
		/// raw event value; next sync is applied only when no newer next-sync refresh or
		/// schedule change has happened since this refresh started.
		/// </summary>
		private async Task RefreshSyncStatusFromServiceAsync()
		{
			// Captured before the await and used as the ordering guard below: if a schedule
			// event publishes during the API round trip, the value read here must not overwrite it.
			int nextSyncRefreshGeneration = BeginNextSyncRefresh();

			try
			{
				var status = await FetchSyncStatusAsync().ConfigureAwait(false);

				lock (_usageStatisticsRefreshLock)
				{
					// A null status means there is no client or the fetch failed. The last
					// SyncCompleted value is then used.
					var lastSyncDisplay = FormatLastSyncDisplay(status?.LastSyncDateIso)
						?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
					if (lastSyncDisplay != null) LastSyncDate = lastSyncDisplay;

					// Last sync is written even when this refresh is stale. Only the next-sync
					// value is guarded.
					if (nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
					{
						if (status != null)
						{
							_nextSyncDateIsoFromService = status.NextSyncDateIso;
							_serviceReportedNoNextSync = string.IsNullOrWhiteSpace(status.NextSyncDateIso);
						}
						NextSync = GetNextSyncDisplay();
					}
				}
			}
			catch (Exception ex)
			{
				_uiLogger?.LogWarning($"Could not read sync status from service: {ex.Message}");
			}
		}

		/// <summary>
		/// Fetches the service's sync status via its config API, or null when no client is wired.
		/// </summary>
		private async Task<AlroRex.ConfigApi.DTOs.SyncStatusDto> FetchSyncStatusAsync()
		{
			if (_syncStatusClient == null)
			{
				return null;
			}

			try
			{
				return await _syncStatusClient.GetSyncStatusAsync().ConfigureAwait(false);
			}
			catch (Exception ex)
			{
				_uiLogger?.LogWarning($"Could not fetch sync status from service: {ex.Message}");
				return null;
			}
		}

		/// <summary>
		/// Order of precedence: the service's date, then the service's explicit "none", then the
		/// schedule service, then N/A. A service value that does not parse is shown verbatim, not
		/// skipped.
		/// </summary>
		private string GetNextSyncDisplay()
		{
			// The service's authoritative next-sync value is checked first.
			string display = FormatLastSyncDisplay(_nextSyncDateIsoFromService);
			if (display != null)
			{
				return display;
			}

			// The service answered with no next run: that is the answer, not a reason to fall
			// through to the schedule service below.
			if (_serviceReportedNoNextSync)
			{
				return "N/A";
			}

			// Last resort, only while nothing has answered yet: the schedule service's next sync date.
			try
			{
				if (_syncScheduleService != null)
				{
					DateTime? nextSync = _syncScheduleService.GetNextSyncDate(false);
					if (nextSync != null)
					{
						DateTime localTime = nextSync.Value.ToLocalTime();
						return localTime.ToString("g", CultureInfo.CurrentCulture);
					}
				}
			}
			catch (Exception ex)
			{
				_uiLogger?.LogWarning($"Could not get next sync from schedule service: {ex.Message}");
			}

			return "N/A";
		}

		/// <summary>
		/// Converts a raw sync timestamp into a localized display string. "N/A" / empty -> null so
		/// the caller keeps the current label; an unparseable value is displayed verbatim.
		/// </summary>
		private static string FormatLastSyncDisplay(string rawValue)
		{
			// Returning null tells callers to keep the current label, so an empty or "N/A" reading
			// never blanks a date already shown.
			if (string.IsNullOrWhiteSpace(rawValue) || string.Equals(rawValue, "N/A", StringComparison.OrdinalIgnoreCase))
			{
				return null;
			}

			if (!DateTime.TryParse(rawValue, out var parsed))
			{
				return rawValue;
			}

			return parsed.ToString("g", CultureInfo.CurrentCulture);
		}

		/// <summary>
		/// Loads usage statistics from the license service
		/// </summary>
		/// <param name="license">Current license information</param>
		private async Task LoadUsageStatisticsAsync(License license, int refreshGeneration, int nextSyncRefreshGeneration)
		{
			try
			{
				// Ensure services are available
				if (_licenseService == null || _registryProvider == null || license == null)
				{
					TryApplyUsageStatisticsRefresh(refreshGeneration, nextSyncRefreshGeneration,
						() => UpdateUsageStatisticsExceptNextSync(
							publishedAppCount: "0",
							publishedUpdateCount: "0",
							publishedCveCount: "0",
							lastSyncDate: "N/A",
							totalSyncs: "0"),
						() => NextSync = "N/A");
					return;
				}

				// Get last sync date from the service's sync status, falling back to the
				// value from the last SyncCompleted event.
				string lastSyncDate = "N/A";
				AlroRex.ConfigApi.DTOs.SyncStatusDto syncStatus = null;

				try
				{
					syncStatus = await FetchSyncStatusAsync().ConfigureAwait(false);
					var display = FormatLastSyncDisplay(syncStatus?.LastSyncDateIso) ?? FormatLastSyncDisplay(_lastSyncDateIsoFromEvent);
					if (display != null)
					{
						lastSyncDate = display;
					}
				}
				catch (Exception ex)
				{
					_uiLogger?.LogWarning($"Could not read last sync from service: {ex.Message}");
				}

				// Counts come from the license object captured before the awaits; the guard
				// decides whether they may still be shown.
				TryApplyUsageStatisticsRefresh(refreshGeneration, nextSyncRefreshGeneration,
					() => UpdateUsageStatisticsExceptNextSync(
						publishedAppCount: license.PublishedApplicationCount.ToString(),
						publishedUpdateCount: license.PublishedUpdateCount.ToString(),
						publishedCveCount: license.PublishedCveCount.ToString(),
						lastSyncDate: lastSyncDate,
						totalSyncs: license.TotalSyncs.ToString()),
					() =>
					{
						// With no status, the previous service answer is kept, and
						// GetNextSyncDisplay falls back from it.
						if (syncStatus != null)
						{
							_nextSyncDateIsoFromService = syncStatus.NextSyncDateIso;
							_serviceReportedNoNextSync = string.IsNullOrWhiteSpace(syncStatus.NextSyncDateIso);
						}
						NextSync = GetNextSyncDisplay();
					});

				_uiLogger?.LogInformation("Usage statistics loaded successfully.");
			}
			catch (Exception ex)
			{
				_uiLogger?.LogException("while loading usage statistics", ex);
				TryApplyUsageStatisticsRefresh(refreshGeneration, nextSyncRefreshGeneration,
					ClearUsageStatisticsExceptNextSync,
					() => NextSync = "N/A");
			}

			await Task.CompletedTask;
		}

		/// <summary>
		/// Claims both refresh generations under one lock. The usage-statistics generation is the
		/// in-order guard for the counts; the next-sync generation lets a completed refresh decide
		/// by itself whether a newer refresh or schedule event has since replaced its next-sync value.
		/// </summary>
		private int BeginUsageStatisticsRefresh(out int nextSyncRefreshGeneration)
		{
			int refreshGeneration;
			lock (_usageStatisticsRefreshLock)
			{
				// The next-sync generation is claimed first and handed back through the out
				// parameter; the local is then reused for the usage generation. Both are bumped
				// under the same lock, so a schedule change cannot land between the two claims.
				refreshGeneration = ++_nextSyncRefreshGeneration;
				nextSyncRefreshGeneration = refreshGeneration;
				refreshGeneration = ++_usageStatisticsRefreshGeneration;
			}

			return refreshGeneration;
		}

		// Next-sync-only refresh claim, for the sync-status pull (RefreshSyncStatusFromServiceAsync),
		// which updates LastSync and NextSync but never the published counts.
		private int BeginNextSyncRefresh()
		{
			lock (_usageStatisticsRefreshLock)
			{
				// Only the next-sync counter moves. Any full refresh already in flight still
				// applies its counts, but it skips its next-sync write.
				return ++_nextSyncRefreshGeneration;
			}
		}

		/// <returns>
		/// False when <paramref name="refreshGeneration"/> is already stale; True when the counts
		/// applied, also when the next-sync value was skipped because a newer next-sync refresh
		/// or schedule change has happened since.
		/// </returns>
		private bool TryApplyUsageStatisticsRefresh(int refreshGeneration, int nextSyncRefreshGeneration,
			Action updateStatistics, Action updateNextSync)
		{
			lock (_usageStatisticsRefreshLock)
			{
				// A refresh that is no longer the newest one writes nothing at all, not even its
				// next sync. Only the most recently started full refresh may publish counts.
				if (refreshGeneration != _usageStatisticsRefreshGeneration)
				{
					return false;
				}

				updateStatistics();
				// A stale next-sync refresh does NOT overwrite the next-sync value a newer
				// OnScheduleChanged or refresh has already published.
				if (nextSyncRefreshGeneration == _nextSyncRefreshGeneration)
				{
					updateNextSync();
				}

				return true;
			}
		}

		private void UpdateUsageStatisticsExceptNextSync(string publishedAppCount, string publishedUpdateCount,
			string publishedCveCount, string lastSyncDate, string totalSyncs)
		{
			PublishedAppCount = publishedAppCount ?? "0";
			PublishedUpdateCount = publishedUpdateCount ?? "0";
			PublishedCveCount = publishedCveCount ?? "0";
			LastSyncDate = lastSyncDate ?? "N/A";
			TotalSyncs = totalSyncs ?? "0";
		}

		private void ClearUsageStatisticsExceptNextSync()
		{
			PublishedAppCount = "0";
			PublishedUpdateCount = "0";
			PublishedCveCount = "0";
			LastSyncDate = "N/A";
			TotalSyncs = "0";
		}

		private async void OnUseTrialCatalogChanged()
		{
			// Don't run while a validation (or other license op) is in flight.
			if (_isValidating)
			{
				return;
			}

			// Same condition as the IsTrialCatalogAvailable getter.
			if (_isTrialCatalogAvailable || string.IsNullOrEmpty(LicenseKey))
			{
				// Confirmation is asked only when switching on. Answering No reverts the toggle
				// through the setter, which publishes a settings change of its own.
				if (UseTrialCatalog && MessageDialogService.ShowWarning("Are you sure you want to enable trial catalog mode? This action will overwrite any products selected in non-trial mode.", "Switch To Trial Catalog Mode?", MessageDialogButton.YesNo) == MessageDialogResult.No)
				{
					UseTrialCatalog = false;
				}
				else
				{
					// Persist the toggle immediately rather than deferring to the user's
					// next Validate click.
					var settings = _coreSettingsService.GetCoreSettings();
					settings.UseTrialCatalog = UseTrialCatalog;

					IsLoading = true;
					// Setting this flag blocks validation and settings-saved reloads until the
					// finally block clears it.
					_isValidating = true;
					try
					{
						// Update UI to reflect the selected mode before any network calls
						if (UseTrialCatalog)
						{
							LicenseStatusText = "Trial mode enabled";
							LicenseFailedReason = LicenseValidationFailureTypes.IsTrial;
							SubscriptionLevel = "Trial";
							ExpirationDate = string.Empty;
							DeviceCount = string.Empty;
							LicensedTo = string.Empty;
							IsLimitedTrialMode = true;
							IsSuspended = false;
							ValidateButtonEnabled = false;
						}
						else
						{
							// Restore the stored license key so the license is queried
							// using the actual key, not an empty/trial marker.
							LicenseKey = _storedLicenseKey ?? string.Empty;
							ValidateButtonEnabled = !string.IsNullOrWhiteSpace(_storedLicenseKey);

							settings.LicenseKey = LicenseKey;
						}

						// A read-only session must not save; returning early keeps the whole
						// change a no-op.
						if (CalteVan.Services.ReadOnlySessionGuard.BlockIfReadOnly(
							MessageDialogService, "save license settings"))
						{
							return;
						}

						_coreSettingsService.SaveCoreSettings(settings);
						EventAggregator.Publish(new CoreSettingsSavedEvent());

						// Make the license service pick up the newly selected catalog right away.
						try
						{
							await _licenseService.ForceRefreshLicense();
							EventAggregator.Publish(new FeaturesRefreshedEvent(true));
						}
						catch (Exception refreshException)
						{
							_uiLogger?.LogException("while force-refreshing license after trial catalog toggle", refreshException);
						}
					}
					finally
					{
						_isValidating = false;
						IsLoading = false;
						((DelegateCommand)ValidateLicenseCommand).RaiseCanExecuteChanged();
					}
				}
			}
		}

		private async Task ValidateLicenseAsync()
		{
			if (_isValidating)
			{
				return;
			}

			try
			{
				// Show loading indicator
				IsLoading = true;
				_isValidating = true;

				// Disable validate button during validation
				((DelegateCommand)ValidateLicenseCommand).RaiseCanExecuteChanged();

				// Save the settings first; stop if the save did not go ahead
				if (await RequestSettingsSaveAsync().ConfigureAwait(true))
				{
					var license = await _licenseService.ForceRefreshLicense();
					EventAggregator.Publish(new FeaturesRefreshedEvent(true));

					// The trial outcome is checked first, so a limited-trial license reports trial
					// success even if it is otherwise active.
					if (UseTrialCatalog || license?.IsLimitedTrial == true)
					{
						await LoadLicenseInformationAsync();
						RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
						MessageDialogService.Show("Trial mode enabled successfully!", "Trial Mode", MessageDialogButton.OK);
					}
					else if (license != null && license.IsActive && license.HasValidID && license.FailedReason == LicenseValidationFailureTypes.None)
					{
						await LoadLicenseInformationAsync();
						RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
						MessageDialogService.Show("License validated successfully!", "License Validation", MessageDialogButton.OK);
					}
					else
					{
						await LoadLicenseInformationAsync();
						RaisePropertyChanged(nameof(IsTrialCatalogAvailable));
						MessageDialogService.ShowError("The license key is invalid or has expired. Please check your license key and try again.", "License Validation Failed", MessageDialogButton.OK);
					}
				}
			}
			catch (Exception ex)
			{
				_uiLogger?.LogException("while validating license", ex);

				// The exception message is shown to the user as it is.
				MessageDialogService.ShowError("An error occurred while validating the license: " + ex.Message, "Validation Error", MessageDialogButton.OK);
			}
			finally
			{
				// Re-enable validate button and hide loading indicator
				_isValidating = false;
				IsLoading = false;
				((DelegateCommand)ValidateLicenseCommand).RaiseCanExecuteChanged();
			}
		}
		#endregion
	}
}
