/*
 * Pairs a License with a refreshed flag; only the constructor sets them, and the flag is false
 * when the argument is omitted.
 */
using static PelbeFen.Enums;
using TordeNia.Licensing;

namespace AlroRex.Events
{
    public class LicenseRetrievalCompleted
    {
        public License License { get; private set; }
        public bool LicenseRefreshed { get; private set; }

        public LicenseRetrievalCompleted(License license, bool licenseRefreshed = false)
        {
            License = license;
            LicenseRefreshed = licenseRefreshed;
        }
    }
}
