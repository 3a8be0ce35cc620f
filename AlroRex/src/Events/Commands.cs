using System;

namespace AlroRex.Events
{
    /// <summary>
    /// Command to trigger an immediate synchronization.
    /// </summary>
    public class RunNowCommand
    {
        /// <summary>
        /// Every argument is optional, so new RunNowCommand() means a full, unattributed, one-time
        /// run.
        /// </summary>
        public RunNowCommand(bool selectiveSync = false, string correlationId = null,
            Guid? scheduleId = null, string requestedBy = null)
        {
            SelectiveSync = selectiveSync;
            CorrelationId = correlationId;
            ScheduleId = scheduleId;
            RequestedBy = requestedBy;
        }

        /// <summary>
        /// True to request a post-scan product selection dialog before publishing.
        /// </summary>
        public bool SelectiveSync { get; set; }

        /// <summary>Schedule row that produced this run; <c>null</c> for one-time / API-triggered runs.</summary>
        public Guid? ScheduleId { get; set; }

        /// <summary>Optional UI-generated id for daemon-owned cancel/progress updates.</summary>
        public string CorrelationId { get; set; }

        /// <summary>Display name of the UI operator (from Windows identity) when triggered from a dialog.</summary>
        public string RequestedBy { get; set; }
    }

    /// <summary>
    /// Command to trigger CVE-specific publishing.
    /// Operates on whatever the cached ScanResult contains.
    /// </summary>
    public class PublishCvePatchesCommand
    {
    }

    /// <summary>
    /// Command to request cancellation of an in-flight cloud-scan run.
    /// <para>
    /// Wired by the Sync Timeline pane's cancel button. Distinct from the
    /// existing <see cref="UiCancelScanCommand"/> (which targets a
    /// UI-initiated catalog scan); this one targets a daemon-initiated
    /// scan running against the cloud catalog API.
    /// </para>
    /// </summary>
    public class CancelSyncRunCommand
    {
        /// <summary>
        /// RunId must match a run known to the daemon.
        /// </summary>
        public CancelSyncRunCommand(Guid runId, string correlationId = null)
        {
            RunId = runId;
            CorrelationId = correlationId;
        }

        /// <summary>The WsUpdateRunRegistry runId of the run to cancel.</summary>
        public Guid RunId { get; }

        /// <summary>
        /// Optional caller-supplied id mirrored on RunStarted so the UI
        /// can correlate the cancel with the origin scan without
        /// tracking back through registry ids.
        /// </summary>
        public string CorrelationId { get; }
    }

    /// <summary>
    /// Full settings refresh from the on-disk store. Originator-agnostic.
    ///
    /// <para>Wire name stays as <c>CoreSettingsChanged</c> for cross-version
    /// back-compat.
    /// The frontend gateway at MainForm.EventBus.cs subscribes to both wire
    /// names so a daemon running an older Core still triggers the refresh
    /// during a rolling-deploy window.</para>
    /// </summary>
    public class ReloadSettingsCommand
    {
    }

}
