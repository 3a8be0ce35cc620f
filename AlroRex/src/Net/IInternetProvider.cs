/*
 * Declares FTP and HTTP file downloads, an FTP size query, and progress and completion events for
 * each protocol.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Threading.Tasks;

namespace AlroRex.Net
{
    public interface IInternetProvider
    {
        Task DownloadFTPFile(Uri remoteFileUri, string destinationFilePath);
        Task<DownloadResult> DownloadHttpFile(PayloadFile payload, string destinationFilePath);
        long GetFtpFileSize(Uri remoteFileUri);

        /// <summary>
        /// FTP progress arrives as a plain int, while HTTP progress uses
        /// DownloadProgressChangedEventArgs, so subscribers handle the two protocols through
        /// separate events.
        /// </summary>
        event EventHandler<int> OnFTPDownloadProgressEventHandler;
        event EventHandler OnFtpDownloadCompletedEventHandler;
        event EventHandler<DownloadProgressChangedEventArgs> OnHttpDownloadProgressEventHandler;
        event EventHandler<AsyncCompletedEventArgs> OnHttpDownloadCompletedEventHandler;
    }
}
