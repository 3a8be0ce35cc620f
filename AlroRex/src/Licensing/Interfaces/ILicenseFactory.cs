using TordeNia.Licensing;
using System;
using System.Linq;

namespace AlroRex.Licensing.Interfaces
{
    /// <summary>
    /// Creates, fetches and describes licenses, and checks license keys and catalog addresses
    /// before they are used.
    /// </summary>
    public interface ILicenseFactory
    {
        /// <summary>
        /// Generate a new license, assuming that we are already activated.
        /// </summary>
        /// <returns>An active license based on the current activation key and license.</returns>
        License CreateNewLicense();

        /// <summary>
        /// Generate a new license for the required parameters.
        /// </summary>
        /// <param name="licenseKey">The license key if activated.</param>
        /// <param name="licenseInfo">The unparsed license information, to be parsed into a new license string.</param>
        /// <returns>An active license based on the given parameters.</returns>
        License CreateNewLicense(string licenseKey, string licenseInfo);

        /// <summary>
        /// Make a call to the licensing service and parse json into a License object
        /// </summary>
        /// <param name="licenseKey">This is the Salesforce LicenseId</param>
        /// <returns></returns>
        License GetLicense(string licenseKey);
        /// <summary>
        /// Returns nothing, so the fetched license is not handed back to the caller through this
        /// method.
        /// </summary>
        void GetLicenseAsync(string licenseKey);

        /// <summary>
        /// Get the trial license with mid-expiry information.
        /// </summary>
        /// <returns></returns>
        License GetTrialLicense();

        /// <summary>
        /// Get the download url for the given license. 
        /// Note: If the 'DownloadURL' field is populated, it will take precedence over the 'AzureDownloadURL'.
        /// </summary>
        /// <param name="license">The license to produce the URL from.</param>
        /// <returns>A URI for downloading content.</returns>
        Uri GetDownloadUrl(License license);

        /// <summary>
        /// Get the appropriate, human-readable message for the given license.
        /// </summary>
        /// <param name="license">A <see cref="License"/> instance.</param>
        /// <returns>Some readable product information.</returns>
        string GetStatusDescription(License license);

        /// <summary>
        /// Whether or not the given license key is in a valid format.
        /// Note: VELVEREN license keys should be at least 34 characters (GUID + A/I indicator) and never longer than 50.
        /// </summary>
        /// <param name="licenseKey">License Key string</param>
        /// <returns>True if the given key is well formed.</returns>
        bool IsLicenseKeyWellformed(string licenseKey);

        /// <summary>
        /// Whether or not the given license is for a trial.
        /// </summary>
        /// <param name="licenseKey">A potential license key.</param>
        /// <returns>True if the key was a trial key; false otherwise.</returns>
        bool IsTrialCatalog(string licenseKey);

        /// <summary>
        /// Whether or not the given string is a catalog URL.
        /// </summary>
        /// <param name="text">The string to use.</param>
        /// <returns>True if the string was a valid catalog URL; false otherwise.</returns>
        bool IsCatalogURL(string text);

        /// <summary>
        /// Parse the given string and return the raw URL.
        /// </summary>
        /// <param name="licenseKey">A VELVEREN-formatted URL.</param>
        /// <returns>The raw URL if one can be parsed, empty string otherwise.</returns>
        string GetCustomerCatalogUrl(string licenseKey);
    }
}
