using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Service that is responsible for getting feature toggle information from the licensing service
    /// and setting the environment variables needed to use preview/pilot functionalities.
    /// </summary>
    public interface IFeatureManagerService
    {
        /// <summary>
        /// Sends a request to the licensing service to get the status of the specified product features.
        /// </summary>
        /// <returns>A list of key/value pairs where the key is the name of the feature and the value is
        /// whether it is currently enabled.</returns>
        Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement();

        /// <summary>
        /// Requests status of a single feature from the licensing service.
        /// </summary>
        /// <param name="feature">Feature toggle to check</param>
        /// <returns>Whether the feature is enabled or not</returns>
        Task<bool> GetFeatureEnablement(FeatureFlags feature);

        /// <summary>
        /// The list the last <see cref="GetFeatureEnablement()"/> call returned, without a new request;
        /// null until the first call.
        /// </summary>
        IEnumerable<FeatureEnablementInfo> GetCachedFeatureEnablement();


        /// <summary>
        /// Sets environment variables to enable/disable preview functionality
        /// </summary>
        /// <param name="enablePreviewFeatures">When true, sets environment variables
        /// to enable preview features.  When false, clears environment variables to
        /// disable preview features.</param>
        Task PreviewFeatures(bool enablePreviewFeatures);

        /// <summary>
        /// Makes an additional licensing service request (for arm/arm64 support) in order to determine if tenancy is
        /// eligible or not for the feature.  The service provides additional checks on top of whether the Arm64
        /// toggle has been enabled.  This allows us to set the expectation of tenancy as early as possible in the flow.
        /// </summary>
        /// <returns>A boolean to determine eligibility</returns>
        Task<bool> IsArmSupportLicenseEligible();
    }
}
