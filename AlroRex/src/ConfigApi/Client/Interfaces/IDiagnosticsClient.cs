/*
 * Downloads service logs to a path, returning a bool, and reads the log directory.
 */
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IDiagnosticsClient
    {
        Task<bool> DownloadServiceLogsAsync(string destinationPath);

        Task<string> GetLogDirectoryAsync();
    }
}
