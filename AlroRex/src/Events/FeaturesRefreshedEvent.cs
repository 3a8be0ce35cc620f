/*
 * Carries one read-only flag, fixed at construction, saying whether the license was refreshed.
 */
namespace AlroRex.Events
{
    public class FeaturesRefreshedEvent
    {
        public FeaturesRefreshedEvent(bool licenseRefreshed)
        {
            LicenseRefreshed = licenseRefreshed;
        }

        public bool LicenseRefreshed { get; }
    }
}
