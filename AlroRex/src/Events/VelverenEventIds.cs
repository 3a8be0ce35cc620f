using Microsoft.Extensions.Logging;

namespace AlroRex.Events
{
    /// <summary>
    /// Static EventId constants used by every VelverenLogger channel.
    ///
    /// <para><b>Subscriber convention.</b> Event-bus subscribers log with the
    /// canonical <c>(EventId, EventMessage)</c> call shape -- distinct from
    /// the <c>LogMessage(message, eventId)</c> shape.</para>
    ///
    /// <para><b>Range conventions.</b> 1xxx = lock-management telemetry.
    /// 2xxx-3xxx = catalog/operation lifecycle (Application, Intune, Update,
    /// Sync). 4xxx-6xxx = successful application and Intune changes.
    /// 9xxx = errors and outcome.</para>
    /// </summary>
    public static class VelverenEventIds
    {
        // 1xxx = lock-management telemetry (informational).
        public static readonly EventId StartOfSync = new EventId(1000, nameof(StartOfSync));
        /// <summary>
        /// The lock-management ids run in sequence from 1001. New ones take the next free number in
        /// the 1xxx range, because an id number that is already in use must never change its
        /// meaning.
        /// </summary>
        public static readonly EventId EnterSlimReadLock = new EventId(1001, nameof(EnterSlimReadLock));
        public static readonly EventId EnterSlimWriteLock = new EventId(1002, nameof(EnterSlimWriteLock));
        public static readonly EventId ExitSlimReadLock = new EventId(1003, nameof(ExitSlimReadLock));
        public static readonly EventId ExitSlimWriteLock = new EventId(1004, nameof(ExitSlimWriteLock));
        public static readonly EventId SlimReadLockTimeout = new EventId(1005, nameof(SlimReadLockTimeout));
        public static readonly EventId SettingsWriteLockTimeout = new EventId(1006, nameof(SettingsWriteLockTimeout));

        // 2xxx = update lifecycle (success/period-end).
        public static readonly EventId SuccessfullyChangedUpdate = new EventId(2000, nameof(SuccessfullyChangedUpdate));

        // 3xxx = catalog/operation lifecycle (in-flight events).
        public static readonly EventId UnsuccessfullyChangedUpdate = new EventId(3000, nameof(UnsuccessfullyChangedUpdate));
        /// <summary>
        /// Changing the number of an existing id would break log filters and audit queries that
        /// match on it. New ids go after the last one used in the block.
        /// </summary>
        public static readonly EventId SyncFailed = new EventId(3001, nameof(SyncFailed));
        public static readonly EventId LicenseProblem = new EventId(3002, nameof(LicenseProblem));
        public static readonly EventId CatalogNotTrusted = new EventId(3003, nameof(CatalogNotTrusted));
        public static readonly EventId UnsuccessfullyChangedApplication = new EventId(3004, nameof(UnsuccessfullyChangedApplication));
        public static readonly EventId SccmConsoleMissing = new EventId(3005, nameof(SccmConsoleMissing));
        public static readonly EventId UnsuccessfullyChangedIntuneApp = new EventId(3006, nameof(UnsuccessfullyChangedIntuneApp));
        public static readonly EventId UnsuccessfullyChangedIntuneUpdate = new EventId(3007, nameof(UnsuccessfullyChangedIntuneUpdate));
        public static readonly EventId CatalogSignDateInvalid = new EventId(3008, nameof(CatalogSignDateInvalid));
        public static readonly EventId SettingsSuccessfullySaved = new EventId(3009, nameof(SettingsSuccessfullySaved));
        public static readonly EventId SettingsFailedToSave = new EventId(3010, nameof(SettingsFailedToSave));
        /// <summary>
        /// The number 3011 is not assigned in this block; 3012 follows 3010 directly.
        /// </summary>
        public static readonly EventId UiOpened = new EventId(3012, nameof(UiOpened));
        // 3013-3014 reserved for local content upload lifecycle.
        public static readonly EventId LocalContentFileUploaded = new EventId(3013, nameof(LocalContentFileUploaded));
        public static readonly EventId LocalContentUploadFailed = new EventId(3014, nameof(LocalContentUploadFailed));
        // 3015-3016 reserved for local permission group lifecycle.
        public static readonly EventId LocalPermissionGroupCreated = new EventId(3015, nameof(LocalPermissionGroupCreated));
        public static readonly EventId LocalPermissionGroupValidationFailed = new EventId(3016, nameof(LocalPermissionGroupValidationFailed));
        // 3017-3018 reserved for local content file deletion lifecycle.
        public static readonly EventId LocalContentFileDeleted = new EventId(3017, nameof(LocalContentFileDeleted));
        public static readonly EventId LocalContentDeleteFailed = new EventId(3018, nameof(LocalContentDeleteFailed));
        // 3019 reserved for generic HTTP-mutation routes in the response handler.
        public static readonly EventId GenericMutationAudited = new EventId(3019, nameof(GenericMutationAudited));
        // 3020 reserved for daemon-side product removal (separate from SuccessfullyChangedApplication so the audit record is unambiguous).
        public static readonly EventId ProductsRemoved = new EventId(3020, nameof(ProductsRemoved));
        // 3021 reserved for daemon-side orphan content cleanup.
        public static readonly EventId ContentCleanup = new EventId(3021, nameof(ContentCleanup));
        /// <summary>
        /// CatalogDownloaded takes 3022, the next number after the reserved 3021.
        /// </summary>
        public static readonly EventId CatalogDownloaded = new EventId(3022, nameof(CatalogDownloaded));

        // 3023 reserved for daemon-side self-update audit (one entry per applied release).
        public static readonly EventId SelfUpdateApplied = new EventId(3023, nameof(SelfUpdateApplied));

        // 3024-3027 reserved for additional source per-product content (loose + bundled) lifecycle.
        public static readonly EventId AdditionalContentFileUploaded = new EventId(3024, nameof(AdditionalContentFileUploaded));
        /// <summary>
        /// Upload, failure, delete and migration take 3024 through 3027 in that order.
        /// </summary>
        public static readonly EventId AdditionalContentUploadFailed = new EventId(3025, nameof(AdditionalContentUploadFailed));
        public static readonly EventId AdditionalContentFileDeleted = new EventId(3026, nameof(AdditionalContentFileDeleted));
        public static readonly EventId AdditionalContentMigrated = new EventId(3027, nameof(AdditionalContentMigrated));

        // 3028 reserved for email reports: manual OAuth consent could not be granted (not an admin, or consent declined).
        public static readonly EventId EmailOAuthPermissionTestFailed = new EventId(3028, nameof(EmailOAuthPermissionTestFailed));

        // 3029 reserved for portable settings export.
        public static readonly EventId SettingsExported = new EventId(3029, nameof(SettingsExported));

        // 3030 reserved for clean UI shutdown; pairs with UiOpened to close the UI session line.
        public static readonly EventId UiClosed = new EventId(3030, nameof(UiClosed));
        public static readonly EventId ContentRepositoryPathNotCompliant = new EventId(3031, nameof(ContentRepositoryPathNotCompliant));


        // 4xxx = catalog/operation lifecycle (success).
        public static readonly EventId SuccessfullyChangedApplication = new EventId(4000, nameof(SuccessfullyChangedApplication));

        // 5xxx = Intune apps (success).
        public static readonly EventId SuccessfullyChangedIntuneApp = new EventId(5000, nameof(SuccessfullyChangedIntuneApp));

        // 6xxx = Intune updates (success).
        public static readonly EventId SuccessfullyChangedIntuneUpdate = new EventId(6000, nameof(SuccessfullyChangedIntuneUpdate));

        // 9xxx = errors and outcome.
        public static readonly EventId EndOfSync = new EventId(9000, nameof(EndOfSync));
        /// <summary>
        /// SyncLoopError through SyncDeferredOperationLockBusy take 9001 through 9005 in sequence,
        /// after EndOfSync at 9000.
        /// </summary>
        public static readonly EventId SyncLoopError = new EventId(9001, nameof(SyncLoopError));
        // The sync loop escaped outside its own try/catch.
        public static readonly EventId WorkerFatalError = new EventId(9002, nameof(WorkerFatalError));
        // A loop iteration was abandoned for being unresponsive and the loop did not restart.
        public static readonly EventId SyncLoopExitedUnexpectedly = new EventId(9003, nameof(SyncLoopExitedUnexpectedly));
        // A restart-required self-upgrade finished its package work but the
        // restart did not happen, so the new version has not taken effect.
        public static readonly EventId SelfUpgradeRestartMissed = new EventId(9004, nameof(SelfUpgradeRestartMissed));
        // The pre-sync wait for an in-flight deferred operation timed out.
        public static readonly EventId SyncDeferredOperationLockBusy = new EventId(9005, nameof(SyncDeferredOperationLockBusy));
    }
}
