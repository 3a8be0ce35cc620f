/*
 * Declares a disposable downloader that fetches files or strings from a Uri, or from a payload
 * description, in blocking and async forms. The async forms take an optional int progress reporter
 * and a cancellation token, which default to none.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Net
{
    public interface IDownloader : IDisposable
    {
        void DownloadFile(Uri url, string path);
        Task DownloadFileAsync(Uri catalogUrl, string fullName, IProgress<int> progress = null, CancellationToken cancellationToken = default(CancellationToken));
        void DownloadFile(PayloadFile payload);
        string DownloadString(Uri url);
        DownloadJob RetrieveFile(PayloadFile payloadFile);
        Task<string> DownloadStringAsync(Uri url, IProgress<int> progress = null, CancellationToken cancellationToken = default(CancellationToken));
    }
}
