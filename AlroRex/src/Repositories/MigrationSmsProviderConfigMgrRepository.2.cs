/*
 * Decides from the core settings whether a ConfigMgr SMS provider connection is needed, and
 * returns a readable reason with the answer. The static policy checks application publishing first
 * and SUP sync second. The migration repository overrides the base class's connection hook: it
 * reuses that policy and also connects when app migration is enabled. Null settings never lead to
 * a connection.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;

namespace AlroRex.Repositories
{
    public static class ConfigMgrConnectionPolicy
    {
        public const string ApplicationPublishingReason = "ConfigMgr application publishing is enabled";
        public const string SupSyncReason = "the ConfigMgr SUP sync after publishing is enabled";
        public const string AppMigrationReason = "App Migration is enabled";

        public static bool IsApplicationPublishingEnabled(CoreSettings settings)
        {
            return settings != null && settings.EnableSccmApplications && !settings.DisableSccmFeature;
        }

        public static bool IsSupSyncEnabled(CoreSettings settings)
        {
            // All three must hold. SUP sync must be requested, WSUS updates enabled and the WSUS
            // feature not disabled.
            return settings != null && settings.LaunchConfigManagerSupSync && settings.EnableWsusUpdates && !settings.DisableWsusFeature;
        }

        public static bool IsAppMigrationEnabled(CoreSettings settings)
        {
            return settings != null && settings.MigrationEnabled;
        }

        /// <summary>
        /// Publishing is checked first, so when both features are on the reason names publishing.
        /// When the result is false, reason is null.
        /// </summary>
        public static bool IsConnectionNeeded(CoreSettings settings, out string reason)
        {
            if (IsApplicationPublishingEnabled(settings))
            {
                reason = ApplicationPublishingReason;
                return true;
            }

            if (IsSupSyncEnabled(settings))
            {
                reason = SupSyncReason;
                return true;
            }

            reason = null;
            return false;
        }
    }

    public class MigrationSmsProviderConfigMgrRepository : SmsProviderConfigMgrRepository, IMigrationSmsProviderRepository
    {
        public MigrationSmsProviderConfigMgrRepository(ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory)
            : base(coreSettingsService, eventAggregator, loggerFactory)
        {
        }

        protected override bool ShouldConnect(out string reason)
        {
            // Reading the property once makes both checks below use the same settings object.
            CoreSettings settings = CurrentCoreSettings;
            if (ConfigMgrConnectionPolicy.IsConnectionNeeded(settings, out reason))
            {
                return true;
            }

            // Checked only after the shared policy fails, so the migration reason appears only
            // when neither publishing nor SUP sync applies.
            if (ConfigMgrConnectionPolicy.IsAppMigrationEnabled(settings))
            {
                reason = ConfigMgrConnectionPolicy.AppMigrationReason;
                return true;
            }

            // The reason stays null here, as IsConnectionNeeded left it.
            return false;
        }
    }
}
