/*
 * Shows the result of a network endpoint reachability check in a read-only grid dialog, with rows
 * grouped by category. LoadAsync and the Re-run button both go through RefreshAsync. RefreshAsync
 * calls the optional client and passes the report to LoadReport, which can also be called directly
 * with a report obtained elsewhere. LoadReport fills the base class's Items and Notes, sets the
 * header text and raises ReportLoaded. ItemFilterCheck narrows the view using the base Filter
 * text.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Result dialog for the network endpoint reachability check.
    /// </summary>
    /// <remarks>
    /// Lists the internet hosts the service needs to reach, probed from the service machine,
    /// each flagged reachable / blocked.
    /// </remarks>
    public class NetworkReachabilityDialogViewModel : InformationDialogViewModelBase<EndpointReachabilityResult>
    {
        /// <summary>
        /// May be null. In that case the Re-run button is hidden, RefreshAsync does nothing, and
        /// rows appear only through LoadReport.
        /// </summary>
        private readonly INetworkReachabilityClient _client;

        public override string FeatureUsageKey => "NetworkReachability";

        /// <summary>
        /// Raised after a report has been loaded (including a load triggered by the Re-run button).
        /// </summary>
        public event EventHandler<EndpointReachabilityReport> ReportLoaded;

        /// <summary>The report currently shown.</summary>
        public EndpointReachabilityReport Report { get; private set; }

        public NetworkReachabilityDialogViewModel(INetworkReachabilityClient client, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _client = client;

            WindowTitle = "Network Endpoint Reachability";
            ItemType = "Endpoints";
            Target = "Checking required network endpoints from the service machine...";

            OkButtonText = "Close";
            ShowCancelButton = false;
            IsRowSelectable = false;
            RefreshButtonText = "Re-run";
            ShowRefreshButton = client != null;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Endpoint",
                DataField = nameof(EndpointReachabilityResult.Address),
                StartingWidth = 220,
                MinWidth = 180,
                CellPadding = new Thickness(8, 0, 0, 0)
            });
            ColumnConfig.Columns.Add(new Column
            {
                Header = "Status",
                DataField = nameof(EndpointReachabilityResult.StatusDisplay),
                StartingWidth = 100,
                MinWidth = 90
            });
            ColumnConfig.Columns.Add(new Column
            {
                Header = "Used for",
                DataField = nameof(EndpointReachabilityResult.Reason),
                StartingWidth = 220,
                MinWidth = 160
            });

            AutoSizeWidth(700, 1000, 50);
            WindowHeight = 880;

            // Rows are grouped by CategoryDisplay, and the Category sort sets the order of the
            // groups. Sorting IsFailure descending lists failed endpoints first within each group,
            // and Host breaks ties alphabetically.
            View.GroupDescriptions.Add(new PropertyGroupDescription(nameof(EndpointReachabilityResult.CategoryDisplay)));
            View.SortDescriptions.Add(new SortDescription(nameof(EndpointReachabilityResult.Category), ListSortDirection.Ascending));
            View.SortDescriptions.Add(new SortDescription(nameof(EndpointReachabilityResult.IsFailure), ListSortDirection.Descending));
            View.SortDescriptions.Add(new SortDescription(nameof(EndpointReachabilityResult.Host), ListSortDirection.Ascending));
        }

        public override Task LoadAsync()
        {
            return RefreshAsync();
        }

        public override async Task RefreshAsync()
        {
            if (_client == null)
            {
                return;
            }

            // A cancelled run is swallowed without touching Target, Notes or Items. Any other
            // exception is logged, and its message becomes the only note.
            try
            {
                IsLoading = true;
                // ConfigureAwait(true) resumes on the captured context, so LoadReport updates the
                // bound Items and Notes on the thread that started the refresh.
                var report = await _client.RunAsync(_cancellationToken).ConfigureAwait(true);
                LoadReport(report);
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException<string>("while running the network reachability check", ex, "");
                Target = "The network reachability check could not be run.";
                Notes.Clear();
                Notes.Add(ex.Message);
            }
            finally
            {
                // Cleared in finally so the loading state ends after success, cancellation and
                // failure alike.
                IsLoading = false;
            }
        }

        public void LoadReport(EndpointReachabilityReport report)
        {
            // Assigned before the null check, so a null report still clears Report, Items and
            // Notes.
            Report = report;

            Items.Clear();
            Notes.Clear();

            if (report == null)
            {
                Target = "The service did not return a network reachability report.";
                // Returning here means ReportLoaded is raised only for a non-null report.
                return;
            }

            foreach (var result in report.Results)
            {
                Items.Add(result);
            }

            // A blank or whitespace server name falls back to a generic phrase. For example,
            // ServerName " " gives "Network endpoints checked from the service machine".
            var serverName = !string.IsNullOrWhiteSpace(report.ServerName) ? report.ServerName : "the service machine";

            Target = "Network endpoints checked from " + serverName;
            Notes.Add(report.Summary);
            // CheckedAtUtc is converted to local time and printed in the short date and time
            // pattern. The second sentence depends on whether the probes went through a proxy.
            Notes.Add($"Checked at {report.CheckedAtUtc.ToLocalTime():g}. {(report.ProxyUsed ? "Probes were sent through the configured proxy." : "No proxy is configured, so probes were sent directly.")}");

            if (report.HasCriticalFailures)
            {
                Notes.Add("One or more critical endpoints are unreachable. Synchronization will fail until the firewall or proxy allows them.");
            }

            ReportLoaded?.Invoke(this, report);
        }

        protected override bool ItemFilterCheck(EndpointReachabilityResult item)
        {
            // A blank or whitespace Filter keeps every row.
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            // This is a case-insensitive substring match on Host or Reason. For example, Filter
            // "sync" keeps a row whose Reason is "Synchronization" even if its Host lacks that
            // text.
            return (!string.IsNullOrWhiteSpace(item.Host) && item.Host.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0)
                || (!string.IsNullOrWhiteSpace(item.Reason) && item.Reason.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0);
        }
    }
}
