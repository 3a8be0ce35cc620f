/*
 * Persists view preferences as registry values behind read-through caches, and stores named filter
 * presets as registry subkeys. Each property getter reads its value once through IRegistry,
 * falling back to a default, and caches it in a nullable field; later reads return the cache.
 * Setters skip the write when the cache already holds the same value, then update the cache and
 * the registry. For grid view, grouping and the stats panel they also publish a change event
 * through the event aggregator. The filter preset methods map a preset name to a sanitised subkey
 * under a shared root, log and swallow registry failures, and announce saves and deletes with
 * FilterPresetsChangedEvent.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Factories;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using static AlroRex.Settings.CoreSettings;

namespace CalteVan.Services
{
    public class ViewPreferenceService : IViewPreferenceService
    {
        private const string UseGridViewValueName = "UseGridView";
        private const string UseGroupingValueName = "UseGrouping";
        private const string ThemeValueName = "Theme";
        private const string StatsPanelOpenValueName = "StatsPanelOpen";
        private const string LastSelectedIntuneTenantIdValueName = "LastSelectedIntuneTenantId";
        private const string LastSeenVersionValueName = "LastSeenVersion";
        private const string WelcomeNotificationPendingVersionValueName = "WelcomeNotificationPendingVersion";
        private const string WelcomeNotificationShownVersionValueName = "WelcomeNotificationShownVersion";
        /// <summary>
        /// Appending PrivatePreviewVersion gives each version setting its own value name, so a
        /// dismissal stored under one version is not found under another.
        /// </summary>
        private static readonly string PrivatePreviewNotificationDismissedValueName =
            "PrivatePreviewNotificationDismissed_" + PrivatePreviewVersion;
        private readonly IRegistry _registry;
        private readonly IEventAggregator _eventAggregator;
        private readonly VelverenLogger? _logger;
        /// <summary>
        /// Each cache field starts out null, which means the registry has not been read yet, so the
        /// first get triggers the read.
        /// </summary>
        private bool? _cachedGridView;
        private bool? _cachedUseGrouping;
        private string? _cachedTheme;
        private bool? _cachedStatsPanelOpen;
        private string? _cachedLastSelectedIntuneTenantId;
        private bool? _cachedPrivatePreviewNotificationDismissed;
        private string? _cachedLastSeenVersion;
        private string? _cachedWelcomeNotificationPendingVersion;
        private string? _cachedWelcomeNotificationShownVersion;

        public ViewPreferenceService(
            IRegistry registry,
            IEventAggregator eventAggregator,
            ILoggerFactory? loggerFactory = null)
        {
            _registry = registry;
            _eventAggregator = eventAggregator;
            // With no logger factory, _logger stays null and every log call below is skipped
            // through the null-conditional operator.
            _logger = loggerFactory?.CreateInstance(nameof(ViewPreferenceService));
        }

        public bool UseGridView
        {
            get
            {
                if (_cachedGridView.HasValue)
                {
                    return _cachedGridView!.Value;
                }

                var value = _registry.GetRegistryValueOrDefault(UseGridViewValueName, defaultValue: "False");
                // Anything that does not parse as a boolean, such as "yes", counts as false.
                // bool.TryParse ignores case, so "true" and "True" both give true.
                _cachedGridView = bool.TryParse(value, out var result) && result;

                return _cachedGridView!.Value;
            }
            set
            {
                // Before the first get the cache is empty, so the first set always writes and
                // publishes, even if the registry already holds that value.
                if (_cachedGridView.HasValue && _cachedGridView!.Value == value)
                {
                    return;
                }

                _cachedGridView = value;
                _registry.SetRegistryValue(UseGridViewValueName, value.ToString());
                // Subscribers are told only after both the cache and the registry hold the new
                // value.
                _eventAggregator.Publish(new UseGridViewChangedEvent(value));
            }
        }

        public bool UseGrouping
        {
            get
            {
                if (_cachedUseGrouping.HasValue)
                {
                    return _cachedUseGrouping!.Value;
                }

                var value = _registry.GetRegistryValueOrDefault(UseGroupingValueName, defaultValue: "True");
                // Grouping defaults to on: an unparseable stored value such as "1" gives true,
                // because the negated TryParse makes the expression short-circuit to true.
                _cachedUseGrouping = !bool.TryParse(value, out var result) || result;

                return _cachedUseGrouping!.Value;
            }
            set
            {
                if (_cachedUseGrouping.HasValue && _cachedUseGrouping!.Value == value)
                {
                    return;
                }

                _cachedUseGrouping = value;
                _registry.SetRegistryValue(UseGroupingValueName, value.ToString());
                _eventAggregator.Publish(new UseGroupingChangedEvent(value));
            }
        }

        public string ThemePreference
        {
            get
            {
                if (_cachedTheme != null)
                {
                    return _cachedTheme;
                }

                // The ?? guard covers a null result from the registry helper, so the cache is
                // never null after this line and later gets skip the read.
                _cachedTheme = _registry.GetRegistryValueOrDefault(ThemeValueName, defaultValue: "Light") ?? "Light";
                return _cachedTheme;
            }
            set
            {
                if (string.Equals(_cachedTheme, value, StringComparison.Ordinal))
                {
                    return;
                }

                // The cache is set before the write, so if the write throws and is logged, this
                // instance still returns the new theme while the registry keeps the old one.
                // Unlike the boolean settings, no change event is published.
                _cachedTheme = value;

                try
                {
                    _registry.SetRegistryValue(ThemeValueName, value);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("Error saving theme preference to registry", ex);
                }
            }
        }

        public bool IsStatsPanelOpen
        {
            get
            {
                if (_cachedStatsPanelOpen.HasValue)
                {
                    return _cachedStatsPanelOpen!.Value;
                }

                var value = _registry.GetRegistryValueOrDefault(StatsPanelOpenValueName, defaultValue: "False");
                _cachedStatsPanelOpen = bool.TryParse(value, out var result) && result;

                return _cachedStatsPanelOpen!.Value;
            }
            set
            {
                if (_cachedStatsPanelOpen.HasValue && _cachedStatsPanelOpen!.Value == value)
                {
                    return;
                }

                _cachedStatsPanelOpen = value;
                _registry.SetRegistryValue(StatsPanelOpenValueName, value.ToString());
                _eventAggregator.Publish(new StatsPanelOpenChangedEvent(value));
            }
        }

        public Guid? LastSelectedIntuneTenantId
        {
            get
            {
                // The raw string is cached rather than the parsed Guid, so parsing runs on every
                // get, and an invalid stored value logs its warning on each read.
                if (_cachedLastSelectedIntuneTenantId == null)
                {
                    _cachedLastSelectedIntuneTenantId = _registry.GetRegistryValueOrDefault(
                        LastSelectedIntuneTenantIdValueName,
                        defaultValue: string.Empty) ?? string.Empty;
                }

                if (Guid.TryParse(_cachedLastSelectedIntuneTenantId, out var tenantId))
                {
                    return tenantId;
                }

                // TryParse failed — log only when the stored value is non-empty (empty = no pref saved).
                if (!string.IsNullOrWhiteSpace(_cachedLastSelectedIntuneTenantId))
                {
                    _logger?.LogWarning($"Ignoring invalid Intune tenant preference '{_cachedLastSelectedIntuneTenantId}'");
                }

                return null;
            }
            set
            {
                // The "D" format is 32 hex digits in five hyphenated groups. A null value becomes
                // an empty string, which a later get reads back as null without a warning. A
                // stored value in another Guid format still parses on read, but it differs from
                // the "D" string, so setting the same tenant rewrites it in "D" form.
                var persistedValue = value?.ToString("D") ?? string.Empty;
                if (string.Equals(_cachedLastSelectedIntuneTenantId, persistedValue, StringComparison.Ordinal))
                {
                    return;
                }

                _cachedLastSelectedIntuneTenantId = persistedValue;
                _registry.SetRegistryValue(LastSelectedIntuneTenantIdValueName, persistedValue);
            }
        }

        public bool HasDismissedPrivatePreviewNotification
        {
            get
            {
                if (_cachedPrivatePreviewNotificationDismissed.HasValue)
                {
                    return _cachedPrivatePreviewNotificationDismissed!.Value;
                }

                var value = _registry.GetRegistryValueOrDefault(
                    PrivatePreviewNotificationDismissedValueName,
                    defaultValue: "False");
                _cachedPrivatePreviewNotificationDismissed = bool.TryParse(value, out var dismissed) && dismissed;

                return _cachedPrivatePreviewNotificationDismissed!.Value;
            }
            set
            {
                if (_cachedPrivatePreviewNotificationDismissed.HasValue &&
                    _cachedPrivatePreviewNotificationDismissed!.Value == value)
                {
                    return;
                }

                _cachedPrivatePreviewNotificationDismissed = value;
                _registry.SetRegistryValue(
                    PrivatePreviewNotificationDismissedValueName,
                    value.ToString());
            }
        }

        public string LastSeenVersion
        {
            get
            {
                if (_cachedLastSeenVersion != null)
                {
                    return _cachedLastSeenVersion;
                }

                _cachedLastSeenVersion = _registry.GetRegistryValueOrDefault(
                    LastSeenVersionValueName,
                    defaultValue: string.Empty) ?? string.Empty;
                return _cachedLastSeenVersion;
            }
            set
            {
                var persisted = value ?? string.Empty;
                // Empty is a valid persisted value, so persist it whenever it differs
                // from what's cached — no empty guard here.
                if (string.Equals(_cachedLastSeenVersion, persisted, StringComparison.Ordinal))
                {
                    return;
                }

                // The cache is updated before the write, so after a logged failure this instance
                // reports the new version while the registry still holds the old one.
                _cachedLastSeenVersion = persisted;
                try
                {
                    _registry.SetRegistryValue(LastSeenVersionValueName, persisted);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("Failed to persist LastSeenVersion to HKCU.", ex);
                }
            }
        }

        public string WelcomeNotificationPendingVersion
        {
            get
            {
                if (_cachedWelcomeNotificationPendingVersion != null)
                {
                    return _cachedWelcomeNotificationPendingVersion;
                }

                // This is the only value read from and written to the LocalMachine base key; the
                // other values here use the registry helper's default base key.
                _cachedWelcomeNotificationPendingVersion = _registry.GetRegistryValueOrDefault(
                    WelcomeNotificationPendingVersionValueName,
                    defaultValue: string.Empty,
                    RegistryBaseKey.LocalMachine) ?? string.Empty;
                return _cachedWelcomeNotificationPendingVersion;
            }
            set
            {
                var persisted = value ?? string.Empty;
                if (string.Equals(_cachedWelcomeNotificationPendingVersion, persisted, StringComparison.Ordinal))
                {
                    return;
                }

                try
                {
                    _registry.SetRegistryValue(
                        WelcomeNotificationPendingVersionValueName,
                        persisted,
                        RegistryBaseKey.LocalMachine);
                    // Only cache after a successful write so a throw does not leave the cache
                    // out of sync with the registry.
                    _cachedWelcomeNotificationPendingVersion = persisted;
                }
                catch (Exception ex)
                {
                    // After a failed write the cache keeps its previous value, so a later set with
                    // the same version retries the write instead of being skipped.
                    _logger?.LogException("Failed to persist WelcomeNotificationPendingVersion to HKLM.", ex);
                }
            }
        }

        public string WelcomeNotificationShownVersion
        {
            get
            {
                if (_cachedWelcomeNotificationShownVersion != null)
                {
                    return _cachedWelcomeNotificationShownVersion;
                }

                _cachedWelcomeNotificationShownVersion = _registry.GetRegistryValueOrDefault(
                    WelcomeNotificationShownVersionValueName,
                    defaultValue: string.Empty) ?? string.Empty;
                return _cachedWelcomeNotificationShownVersion;
            }
            set
            {
                var persisted = value ?? string.Empty;
                if (string.Equals(_cachedWelcomeNotificationShownVersion, persisted, StringComparison.Ordinal))
                {
                    return;
                }

                // As with LastSeenVersion, the cache changes even if the write below fails.
                _cachedWelcomeNotificationShownVersion = persisted;
                try
                {
                    _registry.SetRegistryValue(WelcomeNotificationShownVersionValueName, persisted);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("Failed to persist WelcomeNotificationShownVersion to HKCU.", ex);
                }
            }
        }

        // -------------------------------------------------------------------
        // Saved filter presets — Methods
        // -------------------------------------------------------------------

        private const string FilterRootSubKey = "SavedFilters";

        /// <summary>
        /// Builds the subkey path under the shared root; for example, "Team view" gives
        /// SavedFilters\Team view.
        /// </summary>
        private static string FilterSubKeyPath(string presetName)
        {
            return FilterRootSubKey + @"\" + SanitiseKeySegment(presetName);
        }

        private static string SanitiseKeySegment(string segment)
        {
            // Every character that is not a word character or a space becomes an underscore, so
            // "Q3/EMEA: all" becomes "Q3_EMEA_ all". Distinct names such as "a/b" and "a:b" map to
            // the same subkey "a_b". A null name becomes empty, giving the path "SavedFilters\".
            // The output holds only kept characters, so sanitising an already sanitised name
            // leaves it unchanged.
            return Regex.Replace(segment ?? string.Empty, @"[^\w ]", "_");
        }

        public IReadOnlyList<string> GetSavedFilterNames()
        {
            try
            {
                // The names returned are the sanitised subkey names, not the names callers passed
                // to SaveFilterPreset. Passing one back to Load or Delete still works because
                // sanitising is idempotent.
                return _registry.GetSubKeyNames(FilterRootSubKey);
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error reading saved filter names from registry", ex);
                // On failure an empty list is returned, so callers cannot tell a read error from
                // having no presets.
                return Array.Empty<string>();
            }
        }

        public void SaveFilterPreset(string presetName, IReadOnlyDictionary<string, string> values)
        {
            // Only a null dictionary escapes as an exception: this check sits outside the try,
            // while every registry failure below is logged and swallowed.
            if (values == null) throw new ArgumentNullException(nameof(values));

            try
            {
                var subKey = FilterSubKeyPath(presetName);
                // Each entry is written as one value, and values already in the subkey whose names
                // are not in the dictionary are left in place. If a write throws partway, the
                // earlier entries stay written and no event is published.
                foreach (var kvp in values)
                {
                    _registry.SetValueInSubKey(subKey, kvp.Key, kvp.Value);
                }
                _eventAggregator.Publish(new FilterPresetsChangedEvent());
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error saving filter preset to registry", ex);
            }
        }

        public IReadOnlyDictionary<string, string>? LoadFilterPreset(string presetName)
        {
            try
            {
                var subKey = FilterSubKeyPath(presetName);
                var values = _registry.LoadAllValuesFromSubKey(subKey);
                // An empty subkey and a missing preset both come back as null, the same result as
                // a read failure.
                return values.Count == 0 ? null : values;
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error loading filter preset from registry", ex);
                return null;
            }
        }

        public void DeleteFilterPreset(string presetName)
        {
            try
            {
                var subKey = FilterSubKeyPath(presetName);
                _registry.DeleteSubKey(subKey);
                // The event is published only when the delete call returns without throwing.
                _eventAggregator.Publish(new FilterPresetsChangedEvent());
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error deleting filter preset from registry", ex);
            }
        }
    }
}
