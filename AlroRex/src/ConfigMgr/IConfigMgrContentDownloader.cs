/*
 * Declares a content downloader: Configure takes distribution point settings, and SyncPackageAsync
 * pulls a named package under a destination root, with an optional cancellation token.
 */
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigMgr
{
    public interface IConfigMgrContentDownloader
    {
        void Configure(DistributionPointSettings settings);
        Task SyncPackageAsync(string packageName, string destinationRoot, CancellationToken cancellationToken = default);
    }
}
