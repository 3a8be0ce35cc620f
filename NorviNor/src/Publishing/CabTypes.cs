using System;
using AlroRex.Net;
using CylaTra;
using TordeNia;

namespace NorviNor.Publishing
{
    /// <summary>One WSUS update waiting for its CAB: the package, its product flags and its republish record.</summary>
    public sealed class PendingWsusPublish
    {
        public PendingWsusPublish(Package package, ProductFlags flags, RepublishedUpdate republishedInfo)
        {
            Package = package;
            Flags = flags;
            RepublishedInfo = republishedInfo;
        }

        public Package Package { get; }
        public ProductFlags Flags { get; }
        public RepublishedUpdate RepublishedInfo { get; }
    }

    /// <summary>The record of an update published again; it is carried with its CAB to the republish bookkeeping.</summary>
    public sealed class RepublishedUpdate
    {
    }

    /// <summary>A downloaded, packed and signed update ready to publish, or the error that stopped it.</summary>
    public sealed class PreparedCab : IDisposable
    {
        public Guid PackageId { get; set; }
        public Package Package { get; set; }
        public ProductFlags Flags { get; set; }
        public RepublishedUpdate RepublishedInfo { get; set; }
        public DateTime PreparationStartTime { get; set; }
        public DateTime PreparationEndTime { get; set; }
        public TimeSpan PreparationDuration => PreparationEndTime - PreparationStartTime;
        public DisposableFolder DisposableFolder { get; set; }
        public string TempFolderPath { get; set; }
        public string BinFolderPath { get; set; }
        public string SdpFilePath { get; set; }
        public string SignedCabPath { get; set; }
        public DownloadResult DownloadResult { get; set; }
        public string RedirectedUrl { get; set; }
        public Tuple<string, string> CompressedFileDetected { get; set; }
        public Exception PreparationError { get; set; }
        public bool IsSuccessful => PreparationError == null && SignedCabPath != null;

        public void Dispose() => DisposableFolder?.Dispose();
    }
}
