/*
 * Contract for persisted UI preferences: grid and grouping toggles, theme, stats panel state, the
 * last chosen Intune tenant, notification flags and version markers held as strings, plus named
 * filter presets stored as string key/value maps.
 */
using System;
using System.Collections.Generic;

namespace CalteVan.Services
{
    /// <summary>
    /// View preferences, theme, cached settings, and saved filter presets.
    /// </summary>
    public interface IViewPreferenceService
    {
        bool UseGridView { get; set; }
        bool UseGrouping { get; set; }
        string ThemePreference { get; set; }
        bool IsStatsPanelOpen { get; set; }
        Guid? LastSelectedIntuneTenantId { get; set; }
        bool HasDismissedPrivatePreviewNotification { get; set; }
        string LastSeenVersion { get; set; }
        string WelcomeNotificationPendingVersion { get; set; }
        string WelcomeNotificationShownVersion { get; set; }
        /// <summary>
        /// Presets are addressed only by name, and save, load and delete all take the same name
        /// that GetSavedFilterNames lists.
        /// </summary>
        IReadOnlyList<string> GetSavedFilterNames();
        void SaveFilterPreset(string presetName, IReadOnlyDictionary<string, string> values);
        IReadOnlyDictionary<string, string> LoadFilterPreset(string presetName);
        void DeleteFilterPreset(string presetName);
    }
}
