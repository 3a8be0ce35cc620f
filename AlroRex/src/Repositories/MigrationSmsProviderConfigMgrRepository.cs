/*
 * Decides from the current core settings whether a ConfigMgr connection is needed, and returns a
 * reason text with the answer. The static policy combines each feature's enable and disable flags.
 * The migration repository asks the policy first and then adds App Migration as a third reason.
 * Null settings give false at every step.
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
            // A feature counts only when its enable flag is set and its disable flag is clear.
            return settings != null && settings.EnableSccmApplications && !settings.DisableSccmFeature;
        }

        public static bool IsWsusPublishingEnabled(CoreSettings settings)
        {
            return settings != null && settings.EnableWsusUpdates && !settings.DisableWsusFeature;
        }

        public static bool IsSupSyncEnabled(CoreSettings settings)
        {
            // SUP sync also needs WSUS publishing, so the launch flag alone never asks for a
            // connection.
            return settings != null && settings.LaunchConfigManagerSupSync && IsWsusPublishingEnabled(settings);
        }

        public static bool IsAppMigrationEnabled(CoreSettings settings)
        {
            return settings != null &&
                   settings.MigrationEnabled &&
                   (IsApplicationPublishingEnabled(settings) || IsWsusPublishingEnabled(settings));
        }

        /// <summary>
        /// Application publishing is checked before SUP sync, so when both hold, the publishing
        /// reason wins.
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
        public MigrationSmsProviderConfigMgrRepository(
            ICoreSettingsService coreSettingsService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory)
            : base(coreSettingsService, eventAggregator, loggerFactory) { }

        /// <summary>
        /// Example: application publishing off, WSUS on, SUP sync off and migration on. The policy
        /// returns false, then the migration check passes through WSUS, so the result is true with
        /// the App Migration reason.
        /// </summary>
        protected override bool ShouldConnect(out string reason)
        {
            var settings = CurrentCoreSettings;
            if (ConfigMgrConnectionPolicy.IsConnectionNeeded(settings, out reason))
            {
                return true;
            }

            if (ConfigMgrConnectionPolicy.IsAppMigrationEnabled(settings))
            {
                reason = ConfigMgrConnectionPolicy.AppMigrationReason;
                return true;
            }

            // The reason is still null here, as set by IsConnectionNeeded.
            return false;
        }
    }
}
