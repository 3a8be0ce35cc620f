/*
 * Works out whether each product tree in a settings tab is usable, and manages the tenant list
 * that the tab edits. RefreshConfigurationStateAsync runs the tab's own check, then a
 * license-and-cloud check for the custom and WinGet trees. It records each result for the
 * configure-connection command, which reuses them to route the user to a URL or a settings tab.
 * Each tenant add, import and remove first cancels any pending tenant-change operation through one
 * shared CancellationTokenSource. Saves set _suppressCoreSettingsSavedHandler around the write,
 * and the UI tenant collection is then updated in place. Tenant edits finish by publishing
 * settings-changed and tenant-list events.
 */
using velveren.Logger.Extensions;
using AlroRex;
using AlroRex.Cloud;
using AlroRex.Crypto;
using AlroRex.Diagnostics;
using AlroRex.Events;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using AlroRex.Settings;
using CylaTra;
using TordeNia.Configuration;
using TordeNia.Intune;
using Microsoft.Win32;
using CalteVan.View.Settings.Tabs;
using velveren.Logger;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Enums = PelbeFen.Enums;

namespace CalteVan.ViewModel.Settings.Tabs
{
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        #region Configuration Properties

        /// <summary>
        /// Describes the tab's main feed only; the custom and WinGet trees keep their own
        /// IsConfigured flags, set in RefreshConfigurationStateAsync.
        /// </summary>
        public virtual bool IsConfigured
        {
            get => _isConfigured;
            protected set => SetProperty(ref _isConfigured, value);
        }

        /// <summary>
        /// The default check always reports success, so a tab that does not override it is treated
        /// as configured and its secondary trees are judged only by their own checks.
        /// </summary>
        protected virtual async Task<ConfigurationResult> CheckConfigurationAsync()
        {
            await Task.CompletedTask;
            return ConfigurationResult.Success();
        }

        /// <summary>
        /// Custom products use the shared cloud check with isWinGet false, so the license flag
        /// tested is AllowCustomProducts.
        /// </summary>
        protected virtual Task<ConfigurationResult> CheckCustomProductsConfigurationAsync()
        {
            return CheckCloudProductsConfigurationAsync(false);
        }

        /// <summary>
        /// WinGet uses the shared cloud check with isWinGet true; that call also updates
        /// IsWinGetTabVisible as a side effect.
        /// </summary>
        protected virtual Task<ConfigurationResult> CheckWinGetProductsConfigurationAsync()
        {
            return CheckCloudProductsConfigurationAsync(true);
        }

        /// <summary>
        /// Checks the license before the cloud connection, so a user with neither sees the license
        /// message rather than the cloud one. Any exception, including one from the feature
        /// service, becomes an Error result instead of propagating.
        /// </summary>
        private async Task<ConfigurationResult> CheckCloudProductsConfigurationAsync(bool isWinGet)
        {
            // feedName is used as is in user messages and lowercased in the log and error text,
            // e.g. "custom products".
            var feedName = isWinGet
                ? "External apps"
                : "Custom products";

            try
            {
                // Step 1: Check if user has the appropriate license feature
                var feature = isWinGet
                    ? Enums.FeatureFlags.AllowWinGetCatalog
                    : Enums.FeatureFlags.AllowCustomProducts;

                var hasFeature = await _featureManagerService.GetFeatureEnablement(feature);

                // Visibility is updated before the early license return, so losing the feature
                // hides the WinGet tab even though the method then returns LicenseRestricted.
                if (isWinGet)
                {
                    IsWinGetTabVisible = hasFeature && WinGetTree != null;
                }

                // LicenseRestricted carries an action URL, which OnConfigurationActionRequired
                // opens in the browser.
                if (!hasFeature)
                {
                    return ConfigurationResult.LicenseRestricted(
                        $"Your current license does not include {feedName}.",
                        "https://rallatix.com/pricing");
                }

                // Step 2: Check if cloud is configured
                var settings = _coreSettingsService.GetCoreSettings();
                // ServiceNotConfigured with target Cloud makes OnConfigurationActionRequired
                // publish a navigation event to the Cloud settings tab.
                if (!settings.IsCloudConfigured())
                {
                    return ConfigurationResult.ServiceNotConfigured(
                        $"{feedName} require a connection to RallaTix Cloud. " +
                        "Please configure your cloud connection in the Cloud tab.",
                        ConfigurationTarget.Cloud);
                }

                return ConfigurationResult.Success();
            }
            catch (Exception ex)
            {
                // The log and message use the lowercased feed name, e.g. "while checking external
                // apps configuration".
                _uiLogger?.LogException($"while checking {feedName.ToLowerInvariant()} configuration", ex);
                return ConfigurationResult.Error(
                    $"An error occurred while checking the {feedName.ToLowerInvariant()} license.");
            }
        }

        /// <summary>
        /// Base configuration gates everything. When it fails, the custom and WinGet trees copy the
        /// public tree's empty state and cache the base result. When it passes, each secondary tree
        /// runs its own check, and a passing tree becomes visible only once initialized. For
        /// example, base success with no custom license hides the custom tree and shows the
        /// license-restricted empty state.
        /// </summary>
        protected virtual async Task RefreshConfigurationStateAsync()
        {
            _uiLogger?.LogDebug($"[TenantOp] RefreshConfigurationStateAsync START for {TabTitle}, IsLoading={IsLoading}");

            // Captured before the check so a transition can be detected at the end and trigger a
            // first load.
            var wasConfigured = IsConfigured;
            var result = await CheckConfigurationAsync();
            var nowConfigured = result.IsConfigured;

            // Cached for OnConfigureConnectionCommand, which uses it instead of checking again.
            _lastConfigurationResult = result;
            IsConfigured = nowConfigured;
            IsProductTreeVisible = nowConfigured;

            if (PublicTree != null)
            {
                PublicTree.IsConfigured = nowConfigured;
                if (!nowConfigured)
                {
                    // The empty state gets the result plus ConfigureConnectionCommand, so its
                    // action button can route the user to the fix.
                    PublicTree.EmptyState.ApplyConfiguration(result, ConfigureConnectionCommand);
                }
            }

            if (CustomTree != null)
            {
                // When the base check fails, the secondary tree reuses the public tree's empty
                // state. The base result is cached as the custom result so the configure command
                // sends the user to the same fix.
                if (!nowConfigured)
                {
                    CustomTree.IsConfigured = false;
                    CustomTree.EmptyState.CopyFrom(PublicTree.EmptyState);
                    _lastCustomProductsConfigurationResult = result;
                }
                else
                {
                    // Runs only after the base check passed, so a custom failure here means a
                    // missing license, an unconfigured cloud connection or an error.
                    var customResult = await CheckCustomProductsConfigurationAsync();
                    CustomTree.IsConfigured = customResult.IsConfigured;
                    _lastCustomProductsConfigurationResult = customResult;

                    if (!customResult.IsConfigured)
                    {
                        CustomTree.IsVisible = false;
                        CustomTree.EmptyState.ApplyConfiguration(customResult, ConfigureConnectionCommand);
                    }
                    else
                    {
                        // Configured but not yet initialized keeps the tree hidden, which avoids
                        // showing an empty tree before its data has loaded.
                        CustomTree.IsVisible = CustomTree.IsInitialized;
                    }
                }
            }

            // Same pattern as the custom tree, but using the WinGet check and cache field.
            if (WinGetTree != null)
            {
                if (!nowConfigured)
                {
                    WinGetTree.IsConfigured = false;
                    WinGetTree.EmptyState.CopyFrom(PublicTree.EmptyState);
                    _lastWinGetProductsConfigurationResult = result;
                }
                else
                {
                    var winGetResult = await CheckWinGetProductsConfigurationAsync();
                    WinGetTree.IsConfigured = winGetResult.IsConfigured;
                    _lastWinGetProductsConfigurationResult = winGetResult;

                    if (!winGetResult.IsConfigured)
                    {
                        WinGetTree.IsVisible = false;
                        WinGetTree.EmptyState.ApplyConfiguration(winGetResult, ConfigureConnectionCommand);
                    }
                    else
                    {
                        WinGetTree.IsVisible = WinGetTree.IsInitialized;
                    }
                }
            }

            // Only a change of state is logged or acted on, so repeated refreshes with an
            // unchanged result do not reload data.
            if (wasConfigured != nowConfigured)
            {
                _uiLogger?.LogInformation($"{TabTitle} configuration state changed: {wasConfigured} -> {nowConfigured}");

                // Loads data once when the tab moves from unconfigured to configured; a tab
                // already initialized is left alone.
                if (nowConfigured && !IsInitialized)
                {
                    _uiLogger?.LogInformation($"{TabTitle} became configured and is uninitialized — triggering LoadDataAsync");
                    await LoadDataAsync();
                }
            }
        }

        /// <summary>
        /// Only LicenseRestricted and ServiceNotConfigured produce an action; Success, Error and
        /// any other status do nothing here.
        /// </summary>
        protected virtual void OnConfigurationActionRequired(ConfigurationResult result)
        {
            // A license result without a URL falls through to no action, because the
            // ServiceNotConfigured branch does not match it.
            if (result.Status == ConfigurationStatus.LicenseRestricted && !string.IsNullOrEmpty(result.ActionUrl))
            {
                try
                {
                    _uiLogger?.LogInformation($"{TabTitle}: Opening license upgrade URL: {result.ActionUrl}");
                    // Opening the URL is wrapped so a failure shows the URL in a dialog for the
                    // user to open by hand.
                    NavigateToUrl(result.ActionUrl);
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogException($"while opening license upgrade URL for {TabTitle}", ex);
                    MessageDialogService.ShowError(
                        $"Failed to open the license upgrade page. Please visit {result.ActionUrl} manually.",
                        "Navigation Error");
                }
            }
            else if (result.Status == ConfigurationStatus.ServiceNotConfigured)
            {
                // An explicit URL takes priority over Target, so no settings-tab navigation
                // happens when one is set.
                if (!string.IsNullOrEmpty(result.ActionUrl))
                {
                    NavigateToUrl(result.ActionUrl);
                    return;
                }

                // The Intune updates case sends the same reason text as the Intune apps case.
                switch (result.Target)
                {
                    // Each known target publishes a navigation event to the matching settings tab
                    // with a short reason; any other target falls back to OnConfigureConnection.
                    case ConfigurationTarget.Cloud:
                        EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.Cloud, "Custom products require cloud connection"));
                        break;
                    case ConfigurationTarget.ConfigMgr:
                        EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.ConfigMgr, "ConfigMgr connection required"));
                        break;
                    case ConfigurationTarget.IntuneApps:
                        EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.IntuneApps, "Intune connection required"));
                        break;
                    case ConfigurationTarget.IntuneUpdates:
                        EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.IntuneUpdates, "Intune connection required"));
                        break;
                    case ConfigurationTarget.Wsus:
                        EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.Wsus, "WSUS connection required"));
                        break;
                    default:
                        OnConfigureConnection();
                        break;
                }
            }
        }

        /// <summary>
        /// Chooses the result that matches the tree the user is viewing, falling back to
        /// PrimaryProductType when there is no current tree. It prefers the result cached by
        /// RefreshConfigurationStateAsync and runs the matching check synchronously only when
        /// nothing is cached yet.
        /// </summary>
        private void OnConfigureConnectionCommand()
        {
            ConfigurationResult result = null;

            // GetCurrentTree may return null, e.g. before any tree exists; PrimaryProductType then
            // decides which branch applies.
            var currentProductType = GetCurrentTree()?.ProductType ?? PrimaryProductType;

            // A WinGet product type with no cached result and no WinGetTree leaves result null,
            // and the method then does nothing.
            if (IsWinGetProductType(currentProductType))
            {
                if (_lastWinGetProductsConfigurationResult != null)
                {
                    result = _lastWinGetProductsConfigurationResult;
                }
                else if (WinGetTree != null)
                {
                    // Wait and Result block until the check completes; the result is then cached
                    // so later clicks reuse it.
                    var checkTask = CheckWinGetProductsConfigurationAsync();
                    checkTask.Wait();
                    result = checkTask.Result;
                    _lastWinGetProductsConfigurationResult = result;
                }
            }
            else if (IsCustomProductType(currentProductType))
            {
                if (_lastCustomProductsConfigurationResult != null)
                {
                    result = _lastCustomProductsConfigurationResult;
                }
                else if (CustomTree != null)
                {
                    var checkTask = CheckCustomProductsConfigurationAsync();
                    checkTask.Wait();
                    result = checkTask.Result;
                    _lastCustomProductsConfigurationResult = result;
                }
            }
            else
            {
                // The base branch always yields a result, because it runs the check whenever
                // nothing is cached.
                if (_lastConfigurationResult != null)
                {
                    result = _lastConfigurationResult;
                }
                else
                {
                    var checkTask = CheckConfigurationAsync();
                    checkTask.Wait();
                    result = checkTask.Result;
                    _lastConfigurationResult = result;
                }
            }

            // Null here means a secondary feed had neither a cached result nor a tree to check.
            if (result != null)
            {
                OnConfigurationActionRequired(result);
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Raises change notification through SetProperty so bound count labels update.
        /// </summary>
        public int TotalCount
        {
            get => _totalCount;
            set => SetProperty(ref _totalCount, value);
        }

        /// <summary>
        /// The setter assigns the field directly, without SetProperty, so setting it raises no
        /// property-change notification. RefreshConfigurationStateAsync reads it to decide whether
        /// to call LoadDataAsync.
        /// </summary>
        public bool IsInitialized
        {
            get => _isInitialized;
            set => _isInitialized = value;
        }

        /// <summary>
        /// Only this class or derived classes can replace the filter index; assignments notify
        /// through SetProperty.
        /// </summary>
        public ProductFilterIndex FilterIndex
        {
            get => _filterIndex;
            protected set => SetProperty(ref _filterIndex, value);
        }

        /// <summary>
        /// Bound to the selected tree tab; notifies through SetProperty.
        /// </summary>
        public int SelectedTreeTabIndex
        {
            get => _selectedTreeTabIndex;
            set => SetProperty(ref _selectedTreeTabIndex, value);
        }

        #endregion

        #region Tenant Change Operation Management

        /// <summary>
        /// Every tenant operation calls this first, so at most one tenant-change token is live at a
        /// time. Any work started with an earlier token sees it cancelled.
        /// </summary>
        protected CancellationToken CancelPendingTenantOperation()
        {
            // Cancel any in-flight tenant change operation (Repopulate + update checking)
            if (_tenantChangeCts != null)
            {
                // Cancel before Dispose lets code watching the old token see cancellation before
                // the source is released.
                _tenantChangeCts.Cancel();
                _tenantChangeCts.Dispose();
            }
            // A fresh source is created every time, including the first call when none existed.
            _tenantChangeCts = new CancellationTokenSource();

            // If the previous operation had set IsLoading = true, reset it
            // so the new operation starts from a clean state
            if (IsLoading)
            {
                // Clears a loading flag left by the cancelled operation, which would otherwise
                // never reset it.
                IsLoading = false;
            }

            // Callers that only need to cancel earlier work may ignore the returned token.
            return _tenantChangeCts.Token;
        }

        /// <summary>
        /// Starts the operation without awaiting it; the task is kept in _tenantChangeTask. The
        /// wrapper ensures failures are logged rather than left unobserved.
        /// </summary>
        protected void FireTenantChangeAsync(Func<CancellationToken, Task> asyncAction, CancellationToken ct)
        {
            _tenantChangeTask = FireTenantChangeCoreAsync(asyncAction, ct);
        }

        /// <summary>
        /// Cancellation is swallowed silently; every other exception is logged and not rethrown, so
        /// this task never completes faulted.
        /// </summary>
        private async Task FireTenantChangeCoreAsync(Func<CancellationToken, Task> asyncAction, CancellationToken ct)
        {
            try
            {
                await asyncAction(ct);
            }
            catch (OperationCanceledException)
            {
                // Expected when user switches tenant rapidly
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("[TenantOp] Unhandled exception in tenant change operation", ex);
            }
        }

        /// <summary>
        /// Adds an unsaved, blank tenant and selects it, then navigates to the settings tab where
        /// it can be configured. Nothing is written to settings here.
        /// </summary>
        private void OnAddTenant()
        {
            try
            {
                // Cancels any in-flight tenant work, because the selection is about to change.
                CancelPendingTenantOperation();
                var settings = _coreSettingsService.GetCoreSettings();
                // Stops if either the settings or their tenant list is null.
                if (settings?.IntuneTenants == null)
                {
                    _uiLogger?.LogWarning("[TenantOp:Add] Cannot add tenant - settings is null");
                    return;
                }

                // Create new tenant
                var newTenant = new Tenant();
                // Uses the null-conditional operator, so a tenant without authentication settings
                // skips naming.
                newTenant.AuthenticationSettings?.InferFriendlyName();

                // Track this tenant as pending so its PublishSettingsChangedEvent is suppressed
                // until the user explicitly saves settings.
                _pendingTenantIds.Add(newTenant.Id);

                // Added to the UI list only; the tenant reaches the saved settings only through a
                // later explicit save.
                AvailableTenants.Add(newTenant);
                SelectedTenant = newTenant;

                // Determine which tab should be navigated to immediately so
                // the Intune tab shows its unconfigured landing experience.
                var navigationTarget = GetNavigationTarget(false);
                // GetNavigationTarget(false) picks the tab; the event's reason text is shown with
                // the navigation.
                EventAggregator.Publish(new NavigateToSettingsTabEvent(navigationTarget, "Configure new Intune tenant"));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("[TenantOp:Add] adding new tenant", ex);
                MessageDialogService.ShowError($"Error adding tenant: {ex.Message}", "Add Tenant Error");
            }
        }
        /// <summary>
        /// Imports tenants from one or more chosen files into the current settings and saves once.
        /// It then appends the newly added tenants to the UI list, selects the last one and reports
        /// how many were imported versus found. Per-file import errors are shown and the loop
        /// continues; other errors end the whole import with one error dialog.
        /// </summary>
        private void OnImportTenant()
        {
            try
            {
                _uiLogger?.LogInformation("[TenantOp:Import] User requested to import Intune tenant from file");

                // Multiselect allows several files; only .xml and .cab extensions are handled
                // below.
                var dlgOpenFile = new OpenFileDialog()
                {
                    CheckFileExists = true,
                    Filter = "Settings File|*.xml|Cabinet files|*.cab",
                    FilterIndex = 1,
                    Multiselect = true
                };

                // A dismissed dialog returns before anything is cancelled or changed.
                if (!dlgOpenFile.ShowDialog().GetValueOrDefault())
                    return; // User cancelled

                _uiLogger?.LogDebug("[TenantOp:Import] Cancelling any pending tenant change operation before import");
                // Cancellation happens only after the user has chosen files, so cancelling the
                // dialog leaves pending tenant work running.
                CancelPendingTenantOperation();

                var settings = _coreSettingsService.GetCoreSettings();
                if (settings?.IntuneTenants == null)
                {
                    _uiLogger?.LogWarning("[TenantOp:Import] Cannot import tenant - settings is null");
                    return;
                }
                // filesProcessed in fact sums tenants imported, not files; tenantsInFiles sums
                // every tenant found, so the difference counts skipped ones.
                var filesProcessed = 0;
                var tenantsInFiles = 0;

                // Files with any other extension leave importedSettings null and are skipped
                // without a message.
                foreach (var fileName in dlgOpenFile.FileNames)
                {
                    CoreSettings importedSettings = null;
                    var fileExt = new FileInfo(fileName);
                    // The extension is lowercased, so ".CAB" and ".Xml" match the cases below.
                    switch (fileExt.Extension.ToLower())
                    {
                        case ".cab":
                            using (var folder = new DisposableFolder())
                            {
                                _uiLogger?.LogDebug($"[TenantOp:Import] Extracting CAB: {fileName} to temporary folder {folder.FullName}");
                                // Extracts into a DisposableFolder inside a using block, so the
                                // temporary folder is released when the block exits, including via
                                // continue or return.
                                FileSystem.UncompressCabinetFile(fileExt.FullName, folder.FullName);

                                // Only settings.xml at the root of the extracted cabinet is looked
                                // for.
                                var settingsFile = Path.Combine(folder.FullName, "settings.xml");
                                if (!File.Exists(settingsFile))
                                {
                                    _uiLogger?.LogWarning("[TenantOp:Import] No Settings.xml file was found in the Cabinet file.");
                                    // OK skips this file and goes on to the next; Cancel returns
                                    // at once. Tenants merged from earlier files then stay in
                                    // memory only, since the save and summary below are not
                                    // reached.
                                    var kickOut = MessageDialogService.ShowError($"No Settings.xml file was found in the Cabinet file.\n\n[{fileExt.FullName}]", "Error", Enums.MessageDialogButton.OKCancel);
                                    if (kickOut == Enums.MessageDialogResult.OK)
                                        continue;
                                    else
                                        return;
                                }
                                // The settings are read while the extracted folder still exists,
                                // before the using block ends.
                                importedSettings = new CoreSettings(settingsFile, null);
                                break;
                            }
                        // Plain XML files are loaded directly from the chosen path.
                        case ".xml":
                            importedSettings = new CoreSettings(fileName, null);
                            break;
                    }
                    if (importedSettings != null)
                    {
                        try
                        {
                            _uiLogger?.LogDebug($"[TenantOp:Import] Importing Intune tenant from: {fileName}");
                            // Counted before merging, so duplicates that ImportIntuneTenants does
                            // not return are still included in the total.
                            tenantsInFiles += importedSettings.IntuneTenants.Count;
                            // The returned list holds only tenants actually added; its count
                            // drives the success total.
                            var importedTenants = settings.ImportIntuneTenants(importedSettings);
                            filesProcessed += importedTenants.Count;

                            foreach (var newTenant in importedTenants)
                            {
                                _uiLogger?.LogInformation($"[TenantOp:Import] {newTenant.AuthenticationSettings.FriendlyName} has been imported.");

                                // Certificate references do not carry over: the store resets to
                                // "My" and the thumbprint is cleared, after the original is
                                // logged.
                                if (!string.IsNullOrEmpty(newTenant.PublishingSettings.CodeSigningCertificateThumbprint))
                                {
                                    var certRef = $"{newTenant.PublishingSettings.CodeSigningCertificateStoreName}:{newTenant.PublishingSettings.CodeSigningCertificateThumbprint}";
                                    _uiLogger?.LogWarning($"[TenantOp:Import] This tenant uses a code signing certificate. {certRef}");
                                    // The certificate reference is cleared on the imported tenant,
                                    // so it must be set again after import.
                                    newTenant.PublishingSettings.CodeSigningCertificateStoreName = "My";
                                    newTenant.PublishingSettings.CodeSigningCertificateThumbprint = string.Empty;
                                }

                                // Scripts and referenced files are only logged as warnings; the
                                // import does not check that they exist.
                                var scriptList = newTenant.GetScriptList();
                                if (scriptList.Any())
                                {
                                    _uiLogger?.LogWarning("[TenantOp:Import] The following scripts are referenced by this tenant. Please, ensure these files are accessible from this server.");
                                    foreach (var file in scriptList)
                                    {
                                        _uiLogger?.LogWarning(file);
                                    }
                                }

                                var fileList = newTenant.GetReferencedFilesAndFolders();
                                if (fileList.Any())
                                {
                                    _uiLogger?.LogWarning("[TenantOp:Import] The following files and folders are referenced by this tenant. Please, ensure they are accessible from this server.");
                                    foreach (var file in fileList)
                                    {
                                        _uiLogger?.LogWarning(file);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure here affects only this file; the loop continues with the
                            // next one.
                            MessageDialogService.ShowError($"An error occurred while importing Intune settings from file {fileName}. {ex.Message}", "Error");
                        }
                    }
                }

                var importedCount = filesProcessed; // Number of tenants successfully imported
                // Nothing is saved, added or published when no tenant was imported, but the
                // summary dialog is still shown.
                if (importedCount > 0)
                {
                    // Suppress the CoreSettingsSavedEvent handler — this save is intentional and
                    // the event would trigger a full Repopulate, which conflicts with manual collection updates below.
                    _suppressCoreSettingsSavedHandler = true;
                    try
                    {
                        // The try/finally resets the suppression flag even if the save throws, so
                        // later saves still reach the handler.
                        _coreSettingsService.SaveCoreSettings(settings);
                    }
                    finally
                    {
                        _suppressCoreSettingsSavedHandler = false;
                    }
                    _uiLogger?.LogDebug($"[TenantOp:Import] Settings saved. Adding {importedCount} imported tenants to UI collection");

                    // Add imported tenants to the left-hand combo box without rebuilding the full collection.
                    var existingIds = new System.Collections.Generic.HashSet<Guid>(AvailableTenants.Select(t => t.Id));
                    Tenant lastImported = null;
                    // Tenants with null authentication settings are never added to the UI list.
                    foreach (var t in settings.IntuneTenants.Where(t => t != null && t.AuthenticationSettings != null))
                    {
                        // Compares against Ids already in the UI list, so only tenants added by
                        // this import are appended.
                        if (!existingIds.Contains(t.Id))
                        {
                            t.AuthenticationSettings.InferFriendlyName();
                            AvailableTenants.Add(t);
                            lastImported = t;
                            _uiLogger?.LogDebug($"[TenantOp:Import] Added tenant '{t.AuthenticationSettings.FriendlyName}' (Id: {t.Id}) to UI collection");
                        }
                    }

                    // Select the last imported tenant via the normal setter so the selection change is handled as usual.
                    if (lastImported != null)
                    {
                        _uiLogger?.LogDebug($"[TenantOp:Import] Setting SelectedTenant to last imported tenant: {lastImported.AuthenticationSettings?.FriendlyName}");
                        // Selects the last tenant added, in settings order, through the normal
                        // setter.
                        SelectedTenant = lastImported;
                    }

                    // Published after the UI list and selection are updated, so listeners see the
                    // final state.
                    PublishSettingsChanged(true);
                    _uiLogger?.LogDebug("[TenantOp:Import] PublishSettingsChanged completed");

                    // Notify other tabs (InfoViewModel, CloudViewModel) that tenants were imported.
                    EventAggregator.Publish(new TenantListChangedEvent());
                }

                // Example: 2 imported out of 3 found gives title "2 Intune Tenants Imported" and
                // message "2 of 3 tenants imported. 1 tenant was skipped because it is a duplicate
                // of a tenant that already exists."
                var tenantWord = importedCount == 1 ? "Tenant" : "Tenants";
                var title = $"{importedCount} Intune {tenantWord} Imported";

                // Every tenant found but not imported is reported as a duplicate, whatever the
                // reason it was left out.
                var skippedCount = tenantsInFiles - importedCount;
                var message = $"{importedCount} of {tenantsInFiles} {(tenantsInFiles == 1 ? "tenant" : "tenants")} imported.";
                if (skippedCount > 0)
                {
                    message += skippedCount == 1
                        ? " 1 tenant was skipped because it is a duplicate of a tenant that already exists."
                        : $" {skippedCount} tenants were skipped because they are duplicates of tenants that already exist.";
                }

                // Shown even when zero tenants were imported, e.g. "0 of 0 tenants imported."
                MessageDialogService.Show(message, title);
            }
            catch (Exception ex)
            {
                // Catches failures outside the per-file import, such as the dialog, extraction or
                // the save.
                _uiLogger?.LogException("[TenantOp:Import] importing Intune tenant from file", ex);
                MessageDialogService.ShowError($"An error occurred while importing Intune settings: {ex.Message}", "Error");
            }
        }
        /// <summary>
        /// Removes the selected tenant from the saved settings after confirmation, then updates the
        /// selection and the UI list in place. A tenant missing from the settings is left in the UI
        /// list, and no event is published.
        /// </summary>
        private void OnRemoveTenant()
        {
            // Nothing to remove without a selection; no dialog is shown.
            if (SelectedTenant == null) return;

            try
            {
                var tenantName = SelectedTenant.AuthenticationSettings?.FriendlyName ?? "Selected tenant";
                var result = MessageDialogService.ShowWarning(
                    $"Are you sure you want to remove '{tenantName}'?\n\nThis will remove all configuration for this tenant including enabled products and settings.",
                    "Confirm Remove Tenant",
                    Enums.MessageDialogButton.YesNo);

                // Pending work is cancelled only after the user confirms, so answering No changes
                // nothing.
                if (result == Enums.MessageDialogResult.Yes)
                {
                    CancelPendingTenantOperation();

                    var settings = _coreSettingsService.GetCoreSettings();
                    if (settings?.IntuneTenants == null)
                    {
                        _uiLogger?.LogWarning("[TenantOp:Remove] Cannot remove tenant - settings is null");
                        return;
                    }
                    // Matches by Id against the saved settings, not by object reference.
                    var tenantToRemove = settings.IntuneTenants.FirstOrDefault(t => t.Id == SelectedTenant.Id);
                    if (tenantToRemove != null)
                    {
                        settings.IntuneTenants.Remove(tenantToRemove);

                        // Suppressing the saved-event handler keeps a full repopulate from racing
                        // the manual UI update below; the finally always resets the flag.
                        _suppressCoreSettingsSavedHandler = true;
                        try
                        {
                            _coreSettingsService.SaveCoreSettings(settings);
                        }
                        finally
                        {
                            _suppressCoreSettingsSavedHandler = false;
                        }
                        // Remove from the left-hand combo box without rebuilding the full collection.

                        var removedTenantId = tenantToRemove.Id;

                        // Move the selection to another tenant first
                        var newSelection = AvailableTenants.FirstOrDefault(t => t.Id != removedTenantId);
                        // The selection moves before the item is removed, so the list never holds
                        // a selected item that is no longer in it. This picks the first other
                        // tenant, or null if it was the only one.
                        SelectedTenant = newSelection;

                        // Now remove the tenant from the UI collection after the selection change is processed
                        var existingTenant = AvailableTenants.FirstOrDefault(t => t.Id == removedTenantId);
                        if (existingTenant != null)
                        {
                            // Removal happens after the selection change has been handled by the
                            // setter.
                            AvailableTenants.Remove(existingTenant);
                            _uiLogger?.LogDebug($"[TenantOp:Remove] Removed tenant {removedTenantId} from UI collection. Remaining count: {AvailableTenants.Count}");
                        }

                        // Safety net: if the selection ended up null but tenants still remain,
                        // select the first remaining tenant.
                        if (SelectedTenant == null && AvailableTenants.Count > 0)
                        {
                            _uiLogger?.LogWarning("[TenantOp:Remove] Tenant selection was cleared during removal - selecting the first remaining tenant.");
                            SelectedTenant = AvailableTenants[0];
                        }

                        // Published with true after the selection and list changes, as in import.
                        PublishSettingsChanged(true);

                        // Notify other tabs (InfoViewModel, CloudViewModel) that a tenant was removed.
                        EventAggregator.Publish(new TenantListChangedEvent());
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("[TenantOp:Remove] removing tenant", ex);
                MessageDialogService.ShowError($"Error removing tenant: {ex.Message}", "Remove Tenant Error");
            }
        }

        /// <summary>
        /// Removes a tenant from either the pending in-memory list or the persisted settings file.
        /// Intended to be called from the landing screen remove buttons, which always know which
        /// tenant owns the landing screen.
        /// </summary>
        public void RemoveTenantFromLanding(Tenant tenant)
        {
            // A null tenant is ignored.
            if (tenant == null) return;

            // Pending tenants exist only in memory, so they are dropped without the confirmation
            // and save path.
            if (IsTenantPending(tenant.Id))
            {
                RemoveSinglePendingTenant(tenant);
            }
            else
            {
                // The remove command is run with a null parameter, so the target has to be set
                // through SelectedTenant first.
                SelectedTenant = tenant;
                // If the command is null or cannot execute, nothing is removed, though the
                // selection has already moved to this tenant.
                if (RemoveTenantCommand?.CanExecute(null) == true)
                    RemoveTenantCommand.Execute(null);
            }
        }

        #endregion
    }
}
