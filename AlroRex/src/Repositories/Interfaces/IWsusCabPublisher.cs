using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IWsusCabPublisher
    {
        /// <summary>
        /// Returns a numeric status code. Setting both disableTimestamping and enforceTimestamping
        /// is contradictory, so choose one.
        /// </summary>
        Task<uint> SignCabExForPublishingWithTimeStamp(string cabFilePath, string timestampServerUrl, bool disableTimestamping = false, bool enforceTimestamping = false);

        /// <summary>
        /// Publishes the package; the cab must be signed first by
        /// SignCabExForPublishingWithTimeStamp.
        /// </summary>
        Task PublishSignedPackage(string sdpFilePath, string signedCabFilePath, string packageDirectoryName); // The packageDirectoryName parameter is the name of the directory that will be created under the WSUS content directory to hold the package files.

    }
}
