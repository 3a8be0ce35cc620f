using AlroRex.Settings;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// The ConfigMgr (SMS provider) connection settings as they were last loaded or saved: the
    /// baseline the settings window keeps for them.
    /// </summary>
    public sealed class SmsSettingsSnapshot
    {
        private SmsSettingsSnapshot()
        {
        }

        public string SmsProviderName { get; private set; }

        public string SmsSiteIdEncrypted { get; private set; }

        public string SmsLogin { get; private set; }

        public string SmsPassword { get; private set; }

        public bool SmsImpersonation { get; private set; }

        public string SmsBillingCollectionId { get; private set; }

        /// <summary>Copies the SMS values of the settings; null settings give an empty snapshot.</summary>
        public static SmsSettingsSnapshot Capture(CoreSettings settings)
        {
            return new SmsSettingsSnapshot
            {
                SmsProviderName = settings?.SmsProviderName,
                SmsSiteIdEncrypted = settings?.SmsSiteIdEncrypted,
                SmsLogin = settings?.SmsLogin,
                SmsPassword = settings?.SmsPassword,
                SmsImpersonation = settings?.SmsImpersonation ?? false,
                SmsBillingCollectionId = settings?.SmsBillingCollectionId
            };
        }
    }
}
