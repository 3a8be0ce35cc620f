/*
 * Turns one sync run record into display-ready text and flags for a service status list. The
 * constructor derives every value from the record once, so all properties except CancelRequested
 * stay fixed, and a changed run needs a new view model. Title, time text and the scope fallback
 * come from the record alone. Only CancelRequested raises change notifications, and a change also
 * refreshes the cancel button caption.
 */
using System;
using System.Globalization;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using CalteVan.UIResources;

namespace CalteVan.ViewModel.ServiceStatus
{
    public class SyncRunItemViewModel : BindableBase
    {
        public SyncRunItemViewModel(SyncRunInfoDto run)
        {
            if (run == null)
            {
                throw new ArgumentNullException(nameof(run));
            }

            RunId = run.RunId;
            State = run.State;
            IsActive = run.State == SyncRunState.Active;
            IsFailed = run.State == SyncRunState.Failed;
            ErrorMessage = run.ErrorMessage;
            Title = BuildTitle(run);
            // A null, empty or whitespace-only scope falls back to the generic label.
            ScopeSummary = string.IsNullOrWhiteSpace(run.ScopeSummary) ? "All selected products" : run.ScopeSummary;
            TimeText = BuildTimeText(run);
            // Sets the field directly, so construction raises no change notifications.
            _cancelRequested = run.CancelRequested;
        }

        public Guid RunId { get; }
        public SyncRunState State { get; }
        public bool IsActive { get; }
        public bool IsQueued => State == SyncRunState.Queued;
        public bool IsFailed { get; }
        public string ErrorMessage { get; }

        public string StateText
        {
            get
            {
                switch (State)
                {
                    case SyncRunState.Active:
                        return "Running";
                    case SyncRunState.Failed:
                        return "Failed";
                    // Any state other than Active or Failed is shown as queued.
                    default:
                        return "Queued";
                }
            }
        }

        public string Title { get; }
        public string ScopeSummary { get; }
        public string TimeText { get; }

        private bool _cancelRequested;
        public bool CancelRequested
        {
            get => _cancelRequested;
            set
            {
                // The button caption is re-announced only when SetProperty reports a change,
                // because CancelButtonText is derived from this flag.
                if (SetProperty(ref _cancelRequested, value, nameof(CancelRequested)))
                {
                    RaisePropertyChanged(nameof(CancelButtonText));
                }
            }
        }

        public string CancelButtonText => CancelRequested ? "Cancelling..." : "Cancel";

        private static string BuildTitle(SyncRunInfoDto run)
        {
            // Blank names are dropped, and a null list counts as having no names.
            var names = run.ScheduleNames?.Where(n => !string.IsNullOrWhiteSpace(n)).ToList();
            bool hasNames = names != null && names.Count > 0;

            // For Run Now, selective sync outranks schedule names, and catch-up is never added.
            // For example, names "A", " " and "B" give "Run Now (A, B)".
            if (run.RunNow)
            {
                if (run.SelectiveSync)
                {
                    return "Run Now (selective sync)";
                }

                return !hasNames
                    ? "Run Now (full sync)"
                    : "Run Now (" + string.Join(", ", names) + ")";
            }

            string baseTitle = hasNames
                ? string.Join(", ", names)
                : "Scheduled sync";

            if (run.IsCatchUp)
            {
                return baseTitle + " (catch-up)";
            }

            return baseTitle;
        }

        private static string BuildTimeText(SyncRunInfoDto run)
        {
            // Each state uses its own timestamp and falls back to earlier ones. A failed run with
            // no finish time but a start time shows the start time.
            switch (run.State)
            {
                case SyncRunState.Active:
                    return "Started " + FormatTime(run.StartedIso ?? run.QueuedIso);
                case SyncRunState.Failed:
                    return "Failed " + FormatTime(run.FinishedIso ?? run.StartedIso ?? run.QueuedIso);
                default:
                    return "Queued " + FormatTime(run.QueuedIso);
            }
        }

        private static string FormatTime(string iso)
        {
            // A null or unparsable timestamp shows "-". Otherwise the time is shown in the current
            // culture's short date and time pattern.
            if (!DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.None, out var when))
            {
                return "-";
            }

            return when.ToString("g", CultureInfo.CurrentCulture);
        }
    }
}
