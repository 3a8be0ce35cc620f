/*
 * Turns a license key into a License. Trial keys get the parameterless trial license and an empty
 * key gets a NoUrl license. Any other key is sent to the license server through the injected
 * IDownloader, and the License constructor parses the reply. GetLicense does this synchronously,
 * catching failures and falling back to a license built from an empty reply; GetLicenseAsync runs
 * the same call on a started task and delivers the result through LicenseRetrievalCompleted.
 */
using System;
using TorvaVel;
using AlroRex.Net;
using VellaRix;
using System.Threading.Tasks;

namespace SolreLin
{
    public class LicenseFactory
    {
        #region Public Events

        /// <summary>
        /// Raised once per GetLicenseAsync call from the started task, not on the caller's thread;
        /// with no subscriber the result is dropped.
        /// </summary>
        public event LicenseRetrievalCompletedEventHandler LicenseRetrievalCompleted;

        #endregion Public Events

        #region Private Fields

        private IDownloader _downloader;

        #endregion Private Fields

        #region Public Constructors

        public LicenseFactory(IDownloader downloader)
        {
            _downloader = downloader;
        }

        #endregion Public Constructors

        #region Public Delegates

        public delegate void LicenseRetrievalCompletedEventHandler(License license);

        #endregion Public Delegates

        #region Public Methods

        public void GetLicenseAsync(string licenseKey)
        {
            Logger.Write("Checking license: " + MaskLicenseKey(licenseKey), Logger.Severity.Information);
            // The task is neither returned nor awaited, so completion can be observed only through
            // the event.
            Task.Factory.StartNew(() => this.QueryLicenseInfoAsync(licenseKey));
        }

        public License GetLicense(string licenseKey)
        {
            try
            {
                VellaRix.Logger.Write(string.Format("Checking license validity…"), Logger.Severity.Debug);
                License license = null;
                if (License.IsTrialCatalog(licenseKey))
                {
                    license = LicenseFactory.GetTrialLicense();
                    Logger.Write("You are using the trial catalog.", Logger.Severity.Debug);
                }
                else if (string.IsNullOrEmpty(licenseKey))
                {
                    license = new License(string.Empty, null);
                    Logger.Write("No catalog URL provided.", Logger.Severity.Warning);
                }
                else
                {
                    // The downloaded reply feeds SetLicenseInfo; a download exception jumps to the
                    // catch below.
                    license = new License(licenseKey, QueryLicenseServer(licenseKey));
                    Logger.Write((license.HasValidID ? "The subscription licensed to " + license.CompanyName : "This license doesn't match with a valid customer ID."), Logger.Severity.Information);
                }
                return license;
            }
            catch (Exception e)
            {
                Logger.WriteException("while checking the license validity, please verify proxy configurations and firewall settings. [" + MaskLicenseKey(licenseKey) + "]", e, Logger.Severity.Errors, "https://vendor.example/troubleshooting-license-activation-issues");
            }
            // Reached after an exception. For a non-empty, non-trial key, the empty reply leaves
            // the level Unknown and IsActive false, so FailedReason becomes
            // Invalid_ID|Expired|Not_Subscribed = 7.
            return new License(licenseKey, String.Empty);
        }

        public static License GetTrialLicense()
        {
            return new License();
        }

        #endregion Public Methods

        #region Private Methods

        private static string MaskLicenseKey(string licenseKey)
        {
            // Keeps only the last four characters for logging, so ABCDEF becomes ****CDEF; keys of
            // four characters or fewer show as **** alone.
            if (string.IsNullOrEmpty(licenseKey) || licenseKey.Length <= 4)
                return "****";
            return "****" + licenseKey.Substring(licenseKey.Length - 4);
        }

        private void QueryLicenseInfoAsync(string licenseKey)
        {
            License license = this.GetLicense(licenseKey);
            LicenseRetrievalCompleted?.Invoke(license);
        }

        private string QueryLicenseServer(string licenseKey)
        {
            // Requests the customer catalog address with getalldetails appended, and returns the
            // response text for the License constructor to parse.
            return _downloader.DownloadString(new Uri(License.GetCustomerCatalogUrl(licenseKey) + "&getalldetails"));
        }

        #endregion Private Methods
    }
}
