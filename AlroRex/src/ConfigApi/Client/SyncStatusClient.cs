using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Scheduling;
using TallaLin.Interfaces;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client;

/// <summary>
/// HTTP client for sync status API operations.
/// </summary>
public class SyncStatusClient : BaseApiClient, ISyncStatusClient
{
    public SyncStatusClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
        : base(httpClient, "api/sync", registry, loggerFactory)
    {
    }

    /// <summary>
    /// Gets the current sync status including last sync time and next scheduled sync.
    /// </summary>
    /// <param name="recalculateNextSync">If true, forces recalculation of next sync time.</param>
    /// <returns>Sync status DTO.</returns>
    public async Task<SyncStatusDto> GetSyncStatusAsync(bool recalculateNextSync = false)
    {
        var url = _baseRoute + "/status";

        if (recalculateNextSync)
        {
            // Without the flag the query string is omitted entirely rather than sent as false.
            url += "?recalculate=true";
        }

        return await ExecuteRequest<SyncStatusDto>(_httpClient.GetAsync, url).ConfigureAwait(false);
    }

    /// <summary>
    /// Gets sync history from the server for a lookback window of <paramref name="days"/> days,
    /// limited to at most <paramref name="count"/> entries.
    /// </summary>
    /// <param name="days">Lookback window in whole days.</param>
    /// <param name="count">Maximum number of entries to return.</param>
    /// <returns>List of sync results; empty when the server returns none.</returns>
    public async Task<List<SyncResult>> GetSyncHistoryAsync(int days, int count)
    {
        var url = $"{_baseRoute}/history?days={days}&count={count}";
        var history = await ExecuteRequest<List<SyncResult>>(_httpClient.GetAsync, url).ConfigureAwait(false);

        // A null response becomes an empty list so callers can enumerate without a null check.
        return history ?? new List<SyncResult>();
    }

    /// <summary>
    /// Gets the range of retained sync history from the server. Returns empty bounds when the
    /// server returns none.
    /// </summary>
    public async Task<SyncHistoryBounds> GetSyncHistoryBoundsAsync()
    {
        var url = _baseRoute + "/history/range";
        var bounds = await ExecuteRequest<SyncHistoryBounds>(_httpClient.GetAsync, url).ConfigureAwait(false);

        return bounds ?? new SyncHistoryBounds();
    }

    /// <summary>
    /// Gets the service's persisted sync-run options. Returns default options when the server
    /// returns none.
    /// </summary>
    public async Task<SyncRunOptionsDto> GetRunOptionsAsync()
    {
        var url = _baseRoute + "/runoptions";
        var options = await ExecuteRequest<SyncRunOptionsDto>(_httpClient.GetAsync, url).ConfigureAwait(false);

        return options ?? new SyncRunOptionsDto();
    }

    /// <summary>
    /// Requests a sync history export from the server in the given <paramref name="format"/> and
    /// <paramref name="mode"/>, optionally limited to the UTC range
    /// [<paramref name="fromUtc"/>, <paramref name="toUtc"/>].
    /// </summary>
    public async Task<SyncHistoryExport> ExportSyncHistoryAsync(string format, string mode, int count, DateTime? fromUtc, DateTime? toUtc)
    {
        // Format and mode are escaped and null becomes empty, so the parameters are always
        // present, possibly blank.
        var url = $"{_baseRoute}/history/export?format={Uri.EscapeDataString(format ?? string.Empty)}&mode={Uri.EscapeDataString(mode ?? string.Empty)}&count={count}";

        if (fromUtc.HasValue)
        {
            // SpecifyKind relabels the value as UTC without converting it; a local time is sent
            // unchanged with a Z suffix. "o" with the invariant culture gives a round-trip string
            // such as 2024-03-01T08:00:00.0000000Z, which then needs escaping for the colons.
            url += "&from=" + Uri.EscapeDataString(DateTime.SpecifyKind(fromUtc.Value, DateTimeKind.Utc).ToString("o", CultureInfo.InvariantCulture));
        }

        if (toUtc.HasValue)
        {
            url += "&to=" + Uri.EscapeDataString(DateTime.SpecifyKind(toUtc.Value, DateTimeKind.Utc).ToString("o", CultureInfo.InvariantCulture));
        }

        return await ExecuteRequest<SyncHistoryExport>(_httpClient.GetAsync, url).ConfigureAwait(false);
    }

    /// <summary>
    /// POSTs a proposed set of <paramref name="schedules"/> to the service for validation and
    /// returns the conflicts it reports; an empty list means no conflicts.
    /// </summary>
    public async Task<List<SyncScheduleConflict>> ValidateSchedulesAsync(IEnumerable<SyncScheduleEntry> schedules, CancellationToken cancellationToken = default)
    {
        // The input is copied once into a list, so a lazy enumerable is evaluated a single time
        // before the request, and null posts an empty list.
        var body = schedules == null ? new List<SyncScheduleEntry>() : new List<SyncScheduleEntry>(schedules);

        // Despite its name this helper POSTs the body as JSON; ExecuteRequest passes it the URI
        // and token.
        Task<HttpResponseMessage> httpGet(string uri, CancellationToken ct) => _httpClient.PostAsJsonAsync(uri, body, ct);

        var conflicts = await ExecuteRequest<List<SyncScheduleConflict>>(
            httpGet,
            _baseRoute + "/schedules/validate",
            cancellationToken).ConfigureAwait(false);

        // Null maps to an empty list, which callers read as no conflicts.
        return conflicts ?? new List<SyncScheduleConflict>();
    }

    /// <summary>
    /// Gets the service's predicted sync run timeline over the next <paramref name="hours"/>,
    /// based on its persisted schedules. Use the other overload to project a given set of
    /// schedules.
    /// </summary>
    public async Task<SyncScheduleTimeline> GetTimelineAsync(int hours)
    {
        var url = $"{_baseRoute}/timeline?hours={hours}";

        // Unlike the other overload, a null response is returned as is.
        return await ExecuteRequest<SyncScheduleTimeline>(_httpClient.GetAsync, url).ConfigureAwait(false);
    }

    /// <summary>
    /// Projects the given schedules, which are not persisted; hours goes in the query string and
    /// the schedules in the POST body.
    /// </summary>
    public async Task<SyncScheduleTimeline> GetTimelineAsync(IEnumerable<SyncScheduleEntry> schedules, int hours, CancellationToken cancellationToken = default)
    {
        // Same copy rule as validation: evaluated once, and null sends an empty list.
        var body = schedules == null ? new List<SyncScheduleEntry>() : new List<SyncScheduleEntry>(schedules);

        Task<HttpResponseMessage> httpGet(string uri, CancellationToken ct) => _httpClient.PostAsJsonAsync(uri, body, ct);

        var timeline = await ExecuteRequest<SyncScheduleTimeline>(
            httpGet,
            $"{_baseRoute}/schedules/timeline?hours={hours}",
            cancellationToken).ConfigureAwait(false);

        return timeline ?? new SyncScheduleTimeline();
    }

    /// <summary>
    /// Asks the service to cancel the sync run <paramref name="runId"/> and returns whether the
    /// request succeeded.
    /// </summary>
    public Task<bool> CancelRunAsync(Guid runId, CancellationToken cancellationToken = default)
    {
        return ExecuteRequestForSuccess(
            (uri, ct) => _httpClient.PostAsync(uri, new StringContent(string.Empty), ct),
            $"{_baseRoute}/runs/{runId}/cancel",
            $"cancelling sync run {runId}",
            cancellationToken);
    }
}
