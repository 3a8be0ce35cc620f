/*
 * Turns the recorded sync history into downloadable exports and passes a few history queries
 * through to the repository. An export first checks the format and the mode, then picks the syncs
 * for that mode, then loads the items of all picked syncs in one repository call and attaches them
 * to their syncs. Last, it renders the syncs as HTML or JSON and wraps the result with a
 * timestamped file name, a content type and the sync count.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using AlroRex.Reporting;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using System.Collections.Generic;
using System;
using System.Linq;

namespace AlroRex.Services
{
    public class SyncResultService : ISyncResultService
    {
        /// <summary>Upper bound of syncs a "last N" export may return.</summary>
        internal const int MaxExportCount = 500;

        private readonly ISyncResultRepository _syncResultRepository;

        public SyncResultService(ISyncResultRepository syncResultRepository)
        {
            _syncResultRepository = syncResultRepository;
        }

        public List<SyncResult> GetRecentSyncResults(int days, int count)
        {
            return _syncResultRepository.GetRecentSyncResults(days, count);
        }

        public SyncHistoryBounds GetHistoryBounds()
        {
            // A null result from the repository becomes an empty bounds object, so callers get an
            // object even when the repository returns null.
            return _syncResultRepository.GetHistoryBounds() ?? new SyncHistoryBounds();
        }

        /// <summary>
        /// Both checks run before any repository read, so an invalid format or mode throws without
        /// touching the history. Any valid format other than "html" (case-insensitive) produces
        /// JSON.
        /// </summary>
        public SyncHistoryExport ExportSyncHistory(string format, string mode, int count, DateTime? fromUtc, DateTime? toUtc)
        {
            if (!SyncHistoryExportFormats.IsValid(format))
            {
                throw new ArgumentException($"Unsupported export format '{format}'.", nameof(format));
            }

            if (!SyncHistoryExportModes.IsValid(mode))
            {
                throw new ArgumentException($"Unsupported export mode '{mode}'.", nameof(mode));
            }

            var syncs = SelectSyncs(mode, count, fromUtc, toUtc);
            AttachItems(syncs);

            var generatedUtc = DateTime.UtcNow;
            // The file name uses the local time of export, for example
            // SyncHistory_<yyyyMMdd>_<HHmmss>.json, while the JSON body records the UTC instant.
            var timestamp = generatedUtc.ToLocalTime().ToString("yyyyMMdd_HHmmss");
            var isHtml = string.Equals(format, "html", StringComparison.OrdinalIgnoreCase);

            return new SyncHistoryExport
            {
                FileName = $"SyncHistory_{timestamp}.{(isHtml ? "html" : "json")}",
                ContentType = isHtml ? "text/html" : "application/json",
                Content = isHtml
                    ? SyncHistoryHtmlReportBuilder.Build(syncs, Environment.MachineName, generatedUtc.ToLocalTime())
                    : BuildJson(syncs, generatedUtc),
                SyncCount = syncs.Count
            };
        }

        /// <summary>
        /// Modes "all", "last" and "lastN" are matched case-insensitively, and every other mode
        /// that passed validation falls through to the date-range branch.
        /// </summary>
        private List<SyncResult> SelectSyncs(string mode, int count, DateTime? fromUtc, DateTime? toUtc)
        {
            if (string.Equals(mode, "all", StringComparison.OrdinalIgnoreCase))
            {
                // Both ends are marked as UTC so the range covers the whole history and has the
                // same kind as the UTC range bounds.
                var minUtc = DateTime.SpecifyKind(DateTime.MinValue, DateTimeKind.Utc);
                var maxUtc = DateTime.SpecifyKind(DateTime.MaxValue, DateTimeKind.Utc);
                return _syncResultRepository.GetStartedBetween(minUtc, maxUtc) ?? new List<SyncResult>();
            }

            if (string.Equals(mode, "last", StringComparison.OrdinalIgnoreCase))
            {
                return _syncResultRepository.GetLatestSyncResults(1) ?? new List<SyncResult>();
            }

            if (string.Equals(mode, "lastN", StringComparison.OrdinalIgnoreCase))
            {
                // Count is only checked in this mode, so a count of 0 or 501 throws here while the
                // other modes ignore it.
                if (count < 1 || count > MaxExportCount)
                {
                    throw new ArgumentOutOfRangeException(nameof(count), $"Count must be between 1 and {MaxExportCount}.");
                }

                return _syncResultRepository.GetLatestSyncResults(count) ?? new List<SyncResult>();
            }

            if (!fromUtc.HasValue || !toUtc.HasValue)
            {
                throw new ArgumentException("A date range export requires both a start and an end date.");
            }

            // Equal start and end are allowed, which gives a single-instant range.
            if (fromUtc.Value > toUtc.Value)
            {
                throw new ArgumentException("The start date must be on or before the end date.");
            }

            return _syncResultRepository.GetStartedBetween(fromUtc.Value, toUtc.Value) ?? new List<SyncResult>();
        }

        /// <summary>
        /// Items for every sync come from one repository call. Each sync then gets its items in
        /// timestamp order, or an empty list when it has none, which replaces any Items it already
        /// held.
        /// </summary>
        private void AttachItems(List<SyncResult> syncs)
        {
            if (syncs.Count == 0)
            {
                return;
            }

            // Grouping by SyncResultId gives each key once, so ToDictionary cannot hit a duplicate
            // key.
            var itemsBySync = (_syncResultRepository.GetItems(syncs.Select(s => s.Id)) ?? new List<SyncResultItem>())
                .GroupBy(i => i.SyncResultId)
                .ToDictionary(g => g.Key, g => g.OrderBy(i => i.TimestampUtc).ToList());

            foreach (var sync in syncs)
            {
                sync.Items = itemsBySync.TryGetValue(sync.Id, out var items) ? items : new List<SyncResultItem>();
            }
        }

        /// <summary>
        /// The anonymous object's property names become the JSON keys. DateTimeZoneHandling.Utc
        /// writes dates as UTC, and StringEnumConverter writes enums by name rather than by number.
        /// </summary>
        private static string BuildJson(List<SyncResult> syncs, DateTime generatedUtc)
        {
            var export = new
            {
                exportedAt = generatedUtc,
                computerName = Environment.MachineName,
                syncCount = syncs.Count,
                syncs
            };

            var settings = new JsonSerializerSettings
            {
                Formatting = Formatting.Indented,
                DateTimeZoneHandling = DateTimeZoneHandling.Utc,
                Converters = { new StringEnumConverter() }
            };

            return JsonConvert.SerializeObject(export, settings);
        }
    }
}
