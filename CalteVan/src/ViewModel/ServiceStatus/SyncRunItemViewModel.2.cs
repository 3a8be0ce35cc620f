/*
 * Turns one sync-run record into read-only display text for a running or queued row. Title, scope,
 * state and a formatted time are all computed once in the constructor. Only the cancel flag can
 * change afterwards, and its setter also notifies CancelButtonText so the button label follows it.
 */
using AlroRex.ConfigApi.DTOs;
using CalteVan.UIResources;
using System;
using System.Globalization;
using System.Linq;

namespace CalteVan.ViewModel.ServiceStatus
{
    /// <summary>
    /// ViewModel for a single running or queued sync run.
    /// </summary>
    public class SyncRunItemViewModel : BindableBase
    {
        private bool _cancelRequested;

        public SyncRunItemViewModel(SyncRunInfoDto run)
        {
            if (run == null) throw new ArgumentNullException(nameof(run));

            RunId = run.RunId;
            // Any state other than Running is shown as queued.
            IsActive = run.State == SyncRunState.Running;
            Title = BuildTitle(run);
            ScopeSummary = string.IsNullOrWhiteSpace(run.ScopeSummary)
                ? "All selected products"
                : run.ScopeSummary;
            // A running row falls back to the queued time when no start time was reported.
            TimeText = IsActive
                ? "Started " + FormatTime(run.StartedIso ?? run.QueuedIso)
                : "Queued " + FormatTime(run.QueuedIso);
            _cancelRequested = run.CancelRequested;
        }

        public Guid RunId { get; }
        public bool IsActive { get; }
        public bool IsQueued => !IsActive;
        public string StateText => IsActive ? "Running" : "Queued";

        public string Title { get; }
        public string ScopeSummary { get; }
        public string TimeText { get; }

        public bool CancelRequested
        {
            get => _cancelRequested;
            set
            {
                if (SetProperty(ref _cancelRequested, value))
                    RaisePropertyChanged(nameof(CancelButtonText));
            }
        }

        public string CancelButtonText => CancelRequested ? "Cancelling..." : "Cancel";

        private static string BuildTitle(SyncRunInfoDto run)
        {
            var names = run.ScheduleNames?.Where(n => !string.IsNullOrWhiteSpace(n)).ToList();
            var hasNames = names != null && names.Count > 0;

            // For example, a scheduled catch-up run named Nightly gives "Nightly (catch-up)". A
            // run-now selective sync ignores its names, and blank names are dropped before any of
            // these checks.
            if (run.RunNow)
            {
                if (run.SelectiveSync) return "Run Now (selective sync)";
                if (!hasNames) return "Run Now (full sync)";
                return "Run Now (" + string.Join(", ", names) + ")";
            }

            var baseName = hasNames ? string.Join(", ", names) : "Scheduled sync";
            return run.IsCatchUp ? baseName + " (catch-up)" : baseName;
        }

        private static string FormatTime(string iso)
        {
            // Null or unparseable input gives "-".
            if (!DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.None, out var t))
                return "-";
            return t.ToString("g", CultureInfo.CurrentCulture);
        }
    }
}
