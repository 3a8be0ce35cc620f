using System;
using System.Threading;

namespace AlroRex.Net
{
    public class DownloadJob
    {
        private ManualResetEvent _manualResetEvent;

        /// <summary>
        /// This is an instance field, not a static one, even though it is named like a constant.
        /// Every job has the same 2-hour value.
        /// </summary>
        public readonly TimeSpan DEFAULT_TIMEOUT = TimeSpan.FromMinutes(120); // 2 hours

        internal DownloadJob(PayloadFile payloadFile)
        {
            if (payloadFile == null)
                throw new ArgumentNullException(nameof(payloadFile));

            // The event starts unset and, once Signal sets it, stays set, so any later wait
            // returns at once.
            _manualResetEvent = new ManualResetEvent(false);
            Id = Guid.NewGuid();
            PayloadFile = payloadFile;
            Result = new DownloadResult();
        }

        /// <summary>
        /// The download Guid
        /// </summary>
        internal Guid Id { get; }

        /// <summary>
        /// The PayloadFile representing the file to download
        /// </summary>
        public PayloadFile PayloadFile { get; }

        /// <summary>
        /// The Downloading result for a PayloadFile item
        /// </summary>
        public DownloadResult Result { get; internal set; }

        internal void Signal()
        {
            _manualResetEvent.Set();
        }

        /// <summary>
        /// Waits for downloadJobResult.Signal before returning. Timeout of 2 hours
        /// </summary>
        public void WaitForCompletion()
        {
            WaitForCompletion(DEFAULT_TIMEOUT);
        }

        /// <summary>
        /// Waits for downloadJobResult.Signal before returning
        /// </summary>
        /// <param name="timeout"></param>
        public void WaitForCompletion(TimeSpan timeout)
        {
            // The return value of WaitOne is discarded, so callers cannot tell completion from
            // timeout. They have to inspect Result.
            _manualResetEvent.WaitOne(timeout);
        }

    }
}
