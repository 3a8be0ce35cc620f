using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services {
	/// <summary>
	/// Resolves next sync dates for the legacy single schedule, whose state sits in root registry
	/// values, and for multi-schedule entries, whose state sits under SyncSchedules\{id}. Daily
	/// slots are randomized by up to RandomizationRangeSeconds. The other recurrence types keep
	/// exact clock times.
	/// </summary>
	public class SyncScheduleService : ISyncScheduleService {
		private const string LastSyncDateRegistryKey = "LastSyncDateISO";
		private const int MaxScheduleRecalculationAttempts = 100;
		private const string NextSyncDateRegistryKey = "NextSyncDateISO";
		private const int RandomizationRangeSeconds = 300;
		private const string SyncSchedulesRegistrySubKey = "SyncSchedules";
		private readonly VelverenLogger _logger;
		private readonly IRegistry _registry;
		private readonly IEventAggregator _eventAggregator;
		private readonly ICoreSettingsService _coreSettingsService;
		private readonly IFeatureManagerService? _featureManagerService;
		/// <summary>
		/// Set as a side effect by the daily calculations. Read-only paths (GetOccurrences,
		/// GetMissedScheduledSync) save it and restore it so their work does not overwrite the
		/// value that GetOriginalScheduleDate reports.
		/// </summary>
		private DateTime? _originalSyncDate;

		/// <summary>
		/// Hard cap on the number of occurrences produced by <see cref="GetOccurrences"/> within a single window.
		/// Bounds memory and protects against misbehaving schedules (e.g. hourly with a tiny interval).
		/// </summary>
		internal const int MaxOccurrences = 2_000;

		/// <summary>
		/// Serializes the "cached next sync resolve" path across callers of
		/// <see cref="GetNextSyncDate(bool)"/> and <see cref="GetNextSyncDate(SyncScheduleEntry, bool)"/>.
		/// </summary>
		private readonly object _nextSyncResolveLock = new();

		public SyncScheduleService(ILoggerFactory loggerFactory, IRegistry registry, IEventAggregator eventaggregator, ICoreSettingsService coreSettingsService, IFeatureManagerService? featureManagerService = null) {
			_logger = loggerFactory.CreateInstance(GetType().Name);
			_registry = registry;
			_eventAggregator = eventaggregator;
			_coreSettingsService = coreSettingsService;
			_featureManagerService = featureManagerService;
		}

		/// <summary>
		/// Removes the cached <see cref="NextSyncDateRegistryKey"/> value from the registry.
		/// </summary>
		public void ClearCachedNextSync() {
			// Per-schedule values are overwritten with an empty string rather than deleted. Every
			// reader treats a blank value as "no cache", so both forms mean the same thing.
			try {
				_registry.DeleteRegistryValue(NextSyncDateRegistryKey, RegistryBaseKey.LocalMachine);
				foreach (string scheduleId in _registry.GetSubKeyNames(SyncSchedulesRegistrySubKey, RegistryBaseKey.LocalMachine)) {
					_registry.SetValueInSubKey($"{SyncSchedulesRegistrySubKey}\\{scheduleId}", NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				}
				_logger.LogDebug("Cleared cached NextSyncDateISO from registry");
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				// Opportunistic cache maintenance; skip gracefully when the registry is not accessible.
				LogRegistryCacheSkipped("clearing cached next sync date", ex);
			} catch (Exception ex) {
				_logger.LogException("while clearing cached next sync date", ex);
			}
		}

		/// <summary>
		/// Computes the next scheduled sync date from the persisted last-sync timestamp (<c>LastSyncDateISO</c>)
		/// and the active schedule configuration, which is read fresh from <see cref="ICoreSettingsService.GetCoreSettings"/>.
		/// Returns <c>null</c> when the schedule is disabled.
		///
		/// <paramref name="forceRecalculate"/> when true skips the cached value, recomputes from
		/// schedule config, and refreshes the cache.
		/// </summary>
		public DateTime? GetNextSyncDate(bool forceRecalculate = false) {
			// This initial value matters only to the catch block below. If anything throws before
			// line 116, the fallback becomes now + 1h.
			DateTime nextSync = DateTime.SpecifyKind(DateTime.Now, DateTimeKind.Local);
			try {
				CoreSettings settings = _coreSettingsService.GetCoreSettings();
				// Settings are read outside the lock. The read-check-write on the cached registry
				// value happens inside it, so two concurrent callers cannot both compute and
				// randomize different dates.
				lock (_nextSyncResolveLock) {
					if (settings.ScheduleMethod == SyncScheduleType.Never) {
						ClearCachedNextSyncForDisabledSchedule();
						return null;
					}

					// Forcing bypasses the cached value entirely. The result is cached even when
					// it is not in the future, unlike the non-forced path.
					if (forceRecalculate) {
						// Recompute from now, passing the last sync so a daily slot that already ran is skipped.
						DateTime? lastSync = _registry.GetRegistryValueOrDefault(LastSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine) is { Length: > 0 } stored
							&& DateTime.TryParse(stored, null, DateTimeStyles.RoundtripKind, out DateTime parsedLastSync)
								? AsLocalTime(parsedLastSync)
								: null;
						DateTime? forcedSync = GetSyncDateInternal(nextSync, settings, applyRandomization: true, lastSyncDate: lastSync);
						if (forcedSync.HasValue) {
							CacheNextSyncToRegistry(forcedSync.Value);
						}
						return forcedSync;
					}

					// GetCachedNextSyncFromRegistry returns only future values, so a past cached
					// date falls through to recomputation here.
					DateTime? cachedNextSync = GetCachedNextSyncFromRegistry();
					if (cachedNextSync.HasValue) {
						// A cached daily value that no longer matches ScheduleTime (within
						// ±RandomizationRangeSeconds) is discarded. Without this, a schedule-time
						// change would keep the old slot until it passed.
						if (IsCachedDailySyncStale(cachedNextSync.Value, settings)) {
							_logger.LogWarning($"Cached NextSyncDateISO ({cachedNextSync:yyyy-MM-dd HH:mm:ss}) does not match the configured daily schedule time of {settings.ScheduleTime:HH:mm}; recomputing from the schedule.");
							ClearCachedNextSync();
						} else {
							_logger.LogDebug($"Using cached NextSyncDateISO from registry: {cachedNextSync:yyyy-MM-dd HH:mm:ss}");
							return cachedNextSync.Value;
						}
					}

					// Read last sync date from registry; fall back to now if never synced
					string lastSyncDateRaw = _registry.GetRegistryValueOrDefault(LastSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
					// TryParse writes default(DateTime) to nextSync on failure, so the fallback
					// must reassign it.
					if (!DateTime.TryParse(lastSyncDateRaw, null, DateTimeStyles.RoundtripKind, out nextSync)) {
						nextSync = DateTime.SpecifyKind(DateTime.Now, DateTimeKind.Local);
						_logger.LogWarning("Could not parse LastSyncDateISO from registry. Using current time as fallback.");
					} else {
						nextSync = AsLocalTime(nextSync);
					}

					// nextSync now holds the last sync time, or now when none was recorded. Hourly
					// may therefore yield a date in the past (last sync 09:00, interval 2, now
					// 14:00 gives 11:00). A past value is returned but not cached.
					DateTime? resultNextSync = settings.ScheduleMethod switch {
						// Hourly always adds the interval from the last run.
						SyncScheduleType.Hourly => AsLocalTime(nextSync.AddHours(settings.HourlyInterval)),

						// Daily skips today's slot when it has passed or the last run already consumed it.
						SyncScheduleType.Daily => GetNextDailySync(nextSync, settings),

						SyncScheduleType.Weekly => GetSyncDate(DateTime.Now, settings) switch {
							DateTime candidate when candidate <= nextSync => AsLocalTime(candidate.AddDays(7)),
							var weeklySync => weeklySync,
						},

						// The first run after the last sync: this month's when it is still ahead of it,
						// also when an offset carries it into the next month.
						SyncScheduleType.DayOfTheNthWeek or SyncScheduleType.Monthly or SyncScheduleType.LastWeekDayOfTheMonth or SyncScheduleType.LastDayOfTheMonth => GetSyncDate(
							nextSync,
							settings
						),

						_ => LogDefaultScheduleFallback(nextSync, settings),
					};

					// Cache the computed date so subsequent calls return the stored value.
					// Only cache when the value is in the future.
					if (resultNextSync.HasValue && resultNextSync.Value > DateTime.Now) {
						// Only future values are cached, so an overdue date is recomputed on every
						// call rather than pinned.
						CacheNextSyncToRegistry(resultNextSync.Value);
					}

					return resultNextSync;
				}
			} catch (Exception ex) {
				_logger.LogException("while computing the next sync date", ex);
				// Any failure yields a retry one hour after nextSync, never null, so callers
				// always get a date unless the schedule is disabled.
				return AsLocalTime(nextSync.AddHours(1));
			}
		}

		/// <summary>
		/// Reads first so that a disabled schedule with no cached value causes no registry writes
		/// on each call.
		/// </summary>
		private void ClearCachedNextSyncForDisabledSchedule() {
			try {
				string cachedNextSync = _registry.GetRegistryValueOrDefault(NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				if (string.IsNullOrWhiteSpace(cachedNextSync)) {
					return;
				}

				_logger.LogDebug("Clearing cached NextSyncDateISO because the sync schedule is disabled.");
				ClearCachedNextSync();
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				// Opportunistic cache maintenance; skip gracefully when the registry is not accessible.
				LogRegistryCacheSkipped("checking cached next sync date while the sync schedule is disabled", ex);
			} catch (Exception ex) {
				_logger.LogException("while checking cached next sync date for a disabled sync schedule", ex);
			}
		}

		/// <summary>
		/// Returns the original schedule date before randomization was applied.
		/// Returns null if no schedule had been calculated.
		/// </summary>
		public DateTime? GetOriginalScheduleDate() {
			return _originalSyncDate;
		}

		/// <summary>
		/// Computes the next sync date for a multi-schedule entry. Returns <c>null</c> when disabled.
		/// </summary>
		public DateTime? GetNextSyncDate(SyncScheduleEntry schedule, bool forceRecalculate = false) {
			// A null schedule, a disabled entry, a missing recurrence and a Disabled type all mean
			// "no next sync".
			if (schedule == null || !schedule.Enabled || schedule.Recurrence == null || schedule.Recurrence.ScheduleType == SyncScheduleType.Never) {
				return null;
			}

			try {
				lock (_nextSyncResolveLock) {
					if (!forceRecalculate) {
						// Only a future per-schedule cache is reused. A past or blank value falls
						// through to recomputation.
						DateTime? cachedNext = GetCachedNextSyncFromRegistry(schedule.Id);
						if (cachedNext.HasValue) {
							return cachedNext.Value;
						}
					}

					DateTime? lastSync = GetLastSyncDate(schedule.Id);
					// GetLastSyncDate falls back to the root LastSyncDateISO, so a schedule that
					// has never run is anchored on the global last run, or on now if there was
					// none.
					DateTime anchor = lastSync ?? DateTime.SpecifyKind(DateTime.Now, DateTimeKind.Local);
					CoreSettings settings = CreateSettingsFromSchedule(schedule);
					// The forced path uses only the schedule's own last sync for daily
					// consumed-slot checks and starts from now. The non-forced path uses the
					// anchor.
					DateTime? nextSync = forceRecalculate
						? GetSyncDateInternal(DateTime.Now, settings, applyRandomization: true, lastSyncDate: GetScheduleOwnLastSyncDate(schedule.Id))
						: GetNextSyncDateFromLastSync(anchor, settings);

					if (nextSync.HasValue && nextSync.Value > DateTime.Now) {
						CacheNextSyncToRegistry(schedule.Id, nextSync.Value);
					}
					return nextSync;
				}
			} catch (Exception ex) {
				_logger.LogException($"while computing the next sync date for schedule {schedule.Id}", ex);
				// Unlike the root overload, errors here yield null, which drops this schedule from
				// due-schedule selection.
				return null;
			}
		}

		public ScheduledSyncOccurrence? GetNextDueSchedule(DateTime now, bool forceRecalculate = false) {
			return GetNextDueScheduleCore(now, entry => GetNextSyncDate(entry, forceRecalculate));
		}

		public ScheduledSyncOccurrence? GetNextDueScheduleAfterRun(DateTime now, IEnumerable<Guid> ranScheduleIds) {
			// A null list is treated as empty. An empty set means nothing ran, so every schedule
			// is forced to recompute.
			HashSet<Guid> ranIds = new(ranScheduleIds ?? Enumerable.Empty<Guid>());
			if (ranIds.Count == 0) {
				return GetNextDueSchedule(now, true);
			}

			return GetNextDueScheduleCore(now, entry => {
				if (!ranIds.Contains(entry.Id)) {
					// Schedules that came due while another schedule ran stay due;
					// otherwise use the cached or recomputed next sync.
					DateTime? persisted = GetOverduePersistedNextSync(entry.Id, now);
					return persisted ?? GetNextSyncDate(entry);
				}

				// Schedules that just ran recompute from their freshly recorded last sync.
				return GetNextSyncDate(entry, true);
			});
		}

		/// <summary>
		/// Returns the persisted per-schedule date only when it is at or before now, even though it
		/// is past. Future values return null so the caller resolves them normally.
		/// </summary>
		private DateTime? GetOverduePersistedNextSync(Guid scheduleId, DateTime now) {
			DateTime? persisted = GetPersistedNextSyncFromRegistry(scheduleId);
			if (!persisted.HasValue || persisted.Value > now) {
				return null;
			}

			_logger.LogDebug($"Schedule {scheduleId} came due at {persisted.Value:s} during another run; keeping it due.");
			return persisted;
		}

		public ScheduledSyncOccurrence? RecalculateAfterSettingsChange(DateTime now) {
			return GetNextDueScheduleCore(now, entry => {
				// Keep schedules that are already overdue; recompute the rest from their schedule.
				DateTime? persisted = GetOverduePersistedNextSync(entry.Id, now);
				return persisted ?? GetNextSyncDate(entry, true);
			});
		}

		/// <summary>
		/// Schedules whose resolver returns null are dropped. The rest are sorted ascending, so the
		/// earliest date leads.
		/// </summary>
		private ScheduledSyncOccurrence? GetNextDueScheduleCore(DateTime now, Func<SyncScheduleEntry, DateTime?> resolveNextSync) {
			IReadOnlyList<SyncScheduleEntry> activeSchedules = GetActiveScheduleEntries();
			List<(SyncScheduleEntry Entry, DateTime? NextSync)> dueCandidates = activeSchedules
				.Select(entry => (Entry: entry, NextSync: resolveNextSync(entry)))
				.Where(item => item.NextSync.HasValue)
				.OrderBy(item => item.NextSync!.Value)
				.ToList();

			var first = dueCandidates.FirstOrDefault();
			// On an empty list FirstOrDefault returns a default tuple whose Entry is null, meaning
			// no schedule is active.
			if (first.Entry == null) {
				return null;
			}

			// The earliest future date is mirrored into the root NextSyncDateISO, which also
			// serves GetMissedScheduledSync. Overdue dates are not written there.
			if (first.NextSync!.Value > now) {
				CacheNextSyncToRegistry(first.NextSync.Value);
			}

			// Every schedule sharing the exact earliest DateTime runs together, and their scopes
			// are merged. Dates differing by even one tick are kept separate.
			List<SyncScheduleEntry> dueSchedules = dueCandidates
				.Where(item => item.NextSync!.Value == first.NextSync!.Value)
				.Select(item => item.Entry)
				.ToList();

			return new ScheduledSyncOccurrence {
				NextSyncDate = first.NextSync!.Value,
				Entries = dueSchedules,
				Scope = SyncScope.Union(dueSchedules.Select(entry => entry.Scope)),
			};
		}

		/// <summary>
		/// Reads persisted values only and never recomputes. A schedule with no stored date is
		/// never due here.
		/// </summary>
		public IReadOnlyList<SyncScheduleEntry> GetDueSchedules(DateTime now) {
			IReadOnlyList<SyncScheduleEntry> schedules = GetActiveScheduleEntries();
			SyncScheduleEntry? firstSchedule = schedules.FirstOrDefault();
			return schedules.Where(entry => {
				DateTime? next = GetPersistedNextSyncFromRegistry(entry.Id);
				// The root fallback applies only to the first entry, which is the only one the
				// legacy single-key mode tracks.
				if (!next.HasValue && firstSchedule != null && entry.Id == firstSchedule.Id) {
					// Legacy single-key mode (multi-schedule disabled) never writes per-schedule subkeys.
					next = GetPersistedRootNextSyncFromRegistry();
				}
				// Due means the stored date is at or before now. Equality counts as due.
				return next is { } value && value <= now;
			}).ToList();
		}

		/// <summary>
		/// Call after a sync completes to record the time in the registry.
		/// The next call to <see cref="GetNextSyncDate(bool)"/> will use this value.
		/// </summary>
		public void SetLastSyncDate(IEnumerable<Guid>? scheduleIds = null) {
			// The same local timestamp in "s" format is written to the root and to each listed
			// schedule, so a combined run records one identical time.
			DateTime now = DateTime.Now;
			string syncDateString = now.ToString("s", CultureInfo.InvariantCulture);
			try {
				_registry.SetRegistryValue(LastSyncDateRegistryKey, syncDateString, RegistryBaseKey.LocalMachine);
				// A null list updates only the root value. Schedules not listed keep their own
				// last-sync values.
				foreach (Guid scheduleId in scheduleIds ?? Enumerable.Empty<Guid>()) {
					_registry.SetValueInSubKey(GetScheduleRegistrySubKey(scheduleId), LastSyncDateRegistryKey, syncDateString, RegistryBaseKey.LocalMachine);
				}
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				// Opportunistic cache maintenance; skip gracefully when the registry is not accessible.
				LogRegistryCacheSkipped("caching LastSyncDateISO to registry", ex);
			} catch (Exception ex) {
				_logger.LogException("while caching LastSyncDateISO to registry", ex);
			}
		}

		/// <summary>
		/// Computes the next sync date as if running now with the specified settings.
		/// Ignores all registry/cache state. Used for the overview panel schedule preview.
		/// </summary>
		public DateTime? GetSchedulePreview(DateTime fromDate, CoreSettings settings) {
			try {
				// Randomization is off, so the preview shows the exact configured clock time. This
				// still sets _originalSyncDate for daily schedules.
				return GetSyncDateInternal(fromDate, settings, applyRandomization: false);
			} catch (Exception ex) {
				_logger.LogException("while calculating schedule preview", ex);
				return null;
			}
		}

		/// <summary>
		/// Expands a schedule entry into a list of upcoming occurrence datetimes between <paramref name="from"/> (exclusive)
		/// and <paramref name="to"/> (inclusive). Respects schedule type, weekly/day/week-of-month fields and the
		/// hourly interval. Caps the result at <see cref="MaxOccurrences"/> entries to bound work and memory.
		///
		/// Does not read or write registry state.
		/// </summary>
		public IReadOnlyList<DateTime> GetOccurrences(SyncScheduleEntry entry, DateTime from, DateTime to) {
			List<DateTime> occurrences = new();
			// An empty window (to <= from) or an inactive entry yields an empty list rather than
			// null.
			if (entry?.Recurrence == null || !entry.Enabled || entry.Recurrence.ScheduleType == SyncScheduleType.Never || to <= from) {
				return occurrences;
			}

			CoreSettings settings = CreateSettingsFromSchedule(entry);
			// GetSyncDateInternal overwrites _originalSyncDate for daily schedules. It is restored
			// in finally, so expansion leaves the live schedule's original date intact.
			DateTime? originalIter = _originalSyncDate;
			try {
				DateTime? next = GetSyncDateInternal(from, settings, applyRandomization: false);
				// The first result can equal from; it is skipped by the > from check. The loop
				// ends at MaxOccurrences entries, even when the window holds more.
				while (next.HasValue && next.Value <= to && occurrences.Count < MaxOccurrences) {
					if (next.Value > from) {
						occurrences.Add(next.Value);
					}

					// Hourly steps by at least 1 hour, so an interval of 0 or less cannot loop in
					// place. Other types restart one minute after the previous slot, so the
					// calculators, which treat a slot <= startingAt as passed, move to the
					// following one.
					DateTime previous = next.Value;
					// Hourly steps by the interval; other schedules recompute from just after the previous occurrence.
					next = settings.ScheduleMethod == SyncScheduleType.Hourly
						? previous.AddHours(Math.Max(1, settings.HourlyInterval))
						: GetSyncDateInternal(previous.AddMinutes(1), settings, applyRandomization: false);

					// A calculator that returns the same or an earlier date would loop forever.
					// Expansion stops at the first non-advancing step.
					if (next.HasValue && next.Value <= previous) {
						_logger.LogDebug($"Schedule '{entry.Name}' did not advance past {previous:yyyy-MM-dd HH:mm}; stopping occurrence expansion.");
						break;
					}
				}
			} catch (Exception ex) {
				_logger.LogException($"while expanding occurrences for schedule '{entry.Name}'", ex);
			} finally {
				_originalSyncDate = originalIter;
			}

			return occurrences;
		}

		/// <summary>
		/// Checks whether a scheduled sync was missed (e.g. due to system sleep or process restart)
		/// without mutating persisted schedule state.
		///
		/// Returns the persisted <c>NextSyncDateISO</c> value when it is in the past; a future value
		/// returns <c>null</c>. When that value is absent or not parseable, the next schedule date is
		/// computed from <c>LastSyncDateISO</c> (without randomization) and returned if it has already passed.
		/// </summary>
		public DateTime? GetMissedScheduledSync() {
			try {
				CoreSettings settings = _coreSettingsService.GetCoreSettings();
				if (settings.ScheduleMethod == SyncScheduleType.Never) {
					return null;
				}

				// Read only: never mutate state while answering.
				string persistedNextRaw = _registry.GetRegistryValueOrDefault(NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				// Any parseable root value decides the answer. A future value returns null without
				// consulting LastSyncDateISO.
				if (DateTime.TryParse(persistedNextRaw, null, DateTimeStyles.RoundtripKind, out DateTime persistedNext)) {
					persistedNext = AsLocalTime(persistedNext);
					if (persistedNext <= DateTime.Now) {
						_logger.LogDebug($"Missed scheduled sync detected. Persisted next run {persistedNext:yyyy-MM-dd HH:mm:ss} (NextSyncDateISO) is in the past.");
						return persistedNext;
					}

					return null;
				}

				// When the persisted NextSyncDateISO is missing, drop back to LastSyncDateISO from the prior run.
				string lastSyncRaw = _registry.GetRegistryValueOrDefault(LastSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				if (!DateTime.TryParse(lastSyncRaw, null, DateTimeStyles.RoundtripKind, out DateTime persistedLastSync)) {
					return null;
				}

				persistedLastSync = AsLocalTime(persistedLastSync);

				// Compute the first slot after the last sync.
				DateTime? rescheduleOriginal = _originalSyncDate;
				DateTime? nextAfterLastSync;
				try {
					// Starting from the last sync returns the first slot strictly after it. For
					// example, daily 02:00 with last sync 01:00 on the 5th gives 02:00 on the 5th,
					// which is missed if now is later.
					nextAfterLastSync = GetSchedulePreview(persistedLastSync, settings);
				} finally {
					_originalSyncDate = rescheduleOriginal;
				}
				if (nextAfterLastSync.HasValue && nextAfterLastSync.Value <= DateTime.Now) {
					_logger.LogDebug($"Missed scheduled sync detected. Last sync {persistedLastSync:yyyy-MM-dd HH:mm:ss}; first due slot {nextAfterLastSync.Value:yyyy-MM-dd HH:mm:ss} is in the past.");
					return nextAfterLastSync.Value;
				}
			} catch (Exception ex) {
				_logger.LogException("while checking for a missed scheduled sync", ex);
			}

			return null;
		}

		/// <summary>
		/// Calculates the sync date based on schedule configuration and starting date.
		/// </summary>
		/// <param name="startingAt">The reference date/time from which to calculate the next sync</param>
		/// <param name="settings">Schedule configuration settings</param>
		/// <returns>The calculated sync date, or startingAt + 1 hour if calculation fails</returns>
		public DateTime? GetSyncDate(DateTime startingAt, CoreSettings settings) {
			// Randomization applies to daily schedules only. The other calculators never
			// randomize.
			return GetSyncDateInternal(startingAt, settings, applyRandomization: true);
		}

		/// <summary>
		/// Determines if schedule settings have changed by comparing old and new settings.
		/// Uses efficient early-exit strategy - returns true as soon as first difference is found.
		/// </summary>
		/// <param name="oldSettings">Previous schedule settings</param>
		/// <param name="newSettings">Updated schedule settings</param>
		/// <returns>True if schedule settings have changed</returns>
		public bool HasScheduleChanged(CoreSettings oldSettings, CoreSettings newSettings) {
			// A null old value counts as changed. A null newSettings is not guarded and would
			// throw.
			if (oldSettings == null) {
				return true;
			}

			// Check schedule method first (most common change)
			if (oldSettings.ScheduleMethod != newSettings.ScheduleMethod) {
				return true;
			}

			// Check schedule-specific settings based on method
			// Use early-exit pattern - return as soon as we find any difference
			switch (newSettings.ScheduleMethod) {
				case SyncScheduleType.Never:
					// No additional settings to check for disabled sync
					return false;

				case SyncScheduleType.Hourly:
					return oldSettings.HourlyInterval != newSettings.HourlyInterval;

				case SyncScheduleType.Daily:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime;

				case SyncScheduleType.Weekly:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime
						   || oldSettings.ScheduleDay != newSettings.ScheduleDay;

				case SyncScheduleType.DayOfTheNthWeek:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime
						   || oldSettings.ScheduleDay != newSettings.ScheduleDay
						   || oldSettings.ScheduleRank != newSettings.ScheduleRank
						   || oldSettings.AddOffsetDay != newSettings.AddOffsetDay
						   || oldSettings.OffsetDay != newSettings.OffsetDay;

				case SyncScheduleType.Monthly:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime
						   || oldSettings.ScheduleDate != newSettings.ScheduleDate;

				case SyncScheduleType.LastWeekDayOfTheMonth:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime
						   || oldSettings.ScheduleDay != newSettings.ScheduleDay;

				case SyncScheduleType.LastDayOfTheMonth:
					return oldSettings.ScheduleTime != newSettings.ScheduleTime;

				default:
					// Unknown schedule type - log warning
					_logger.LogWarning($"Unknown schedule method during change detection: {newSettings.ScheduleMethod}");
					// An unknown method is treated as changed so that callers recompute rather
					// than keep a stale date.
					return true; // Default to true to be safe
			}
		}

		/// <summary>
		/// Randomizes a sync time by applying a ±300 second (5 minute) tolerance range.
		/// This spreads syncs across machines and prevents thundering herd situations.
		/// </summary>
		/// <param name="currentHour">The base time to randomize</param>
		/// <returns>Randomized time, or null if input is null</returns>
		public DateTime? RandomizeTime(DateTime? currentHour) {
			if (!currentHour.HasValue) {
				return null;
			}

			// Random is not thread-safe and _random is a shared static, so every draw is
			// serialized on it.
			lock (_random) {
				// The upper bound of Random.Next is exclusive, so the offset lies in -300..299
				// seconds. 12:00:00 can become anything from 11:55:00 to 12:04:59.
				int randomValue = _random.Next(-1 * RandomizationRangeSeconds, RandomizationRangeSeconds);
				TimeSpan AddTimeSpan = TimeSpan.FromSeconds(randomValue);
				return AsLocalTime(currentHour.Value.Add(AddTimeSpan));
			}
		}

		/// <summary>
		/// Ensures a date/time uses <see cref="DateTimeKind.Local"/> for registry serialization and comparisons.
		/// </summary>
		private static DateTime AsLocalTime(DateTime dateTime) {
			// Only the Kind is relabelled; the clock value never shifts. A UTC-parsed "…Z" time
			// keeps its digits and is then treated as local.
			return dateTime.Kind != DateTimeKind.Local
				? DateTime.SpecifyKind(dateTime, DateTimeKind.Local)
				: dateTime;
		}

		private void CacheNextSyncToRegistry(DateTime nextSync) {
			try {
				DateTime localTime = AsLocalTime(nextSync);
				string formatted = localTime.ToString("s");
				_registry.SetRegistryValue(NextSyncDateRegistryKey, formatted, RegistryBaseKey.LocalMachine);
				_logger.LogDebug("Cached NextSyncDateISO to registry: " + formatted);
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				LogRegistryCacheSkipped("caching NextSyncDateISO to registry", ex);
			} catch (Exception ex) {
				_logger.LogException("while caching NextSyncDateISO to registry", ex);
			}
		}

		private void CacheNextSyncToRegistry(Guid scheduleId, DateTime nextSync) {
			try {
				DateTime localTime = AsLocalTime(nextSync);
				// Stored as "s" (yyyy-MM-ddTHH:mm:ss) without an offset. Readers parse with
				// RoundtripKind and then force Local.
				string formatted = localTime.ToString("s", CultureInfo.InvariantCulture);
				_registry.SetValueInSubKey(GetScheduleRegistrySubKey(scheduleId), NextSyncDateRegistryKey, formatted, RegistryBaseKey.LocalMachine);
				_logger.LogDebug($"Cached schedule {scheduleId} NextSyncDateISO to registry: {formatted}");
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				LogRegistryCacheSkipped($"caching NextSyncDateISO for schedule {scheduleId}", ex);
			} catch (Exception ex) {
				_logger.LogException($"while caching NextSyncDateISO for schedule {scheduleId}", ex);
			}
		}

		private CoreSettings CreateSettingsFromSchedule(SyncScheduleEntry schedule) {
			// A missing recurrence becomes a default model, which keeps the copy below free of
			// null checks.
			SyncScheduleModel recurrence = schedule.Recurrence ?? new SyncScheduleModel();
			return new CoreSettings {
				ScheduleMethod = recurrence.ScheduleType,
				HourlyInterval = recurrence.HourlyInterval,
				ScheduleTime = recurrence.ScheduleTime,
				ScheduleDay = recurrence.ScheduleDay,
				ScheduleDate = recurrence.ScheduleDate,
				ScheduleRank = recurrence.ScheduleRank,
				AddOffsetDay = recurrence.AddOffsetDay,
				OffsetDay = recurrence.OffsetDay,
				RunMissedSyncOnStartup = schedule.RunMissedOnStartup
			};
		}

		public IReadOnlyList<SyncScheduleEntry> GetActiveSchedules() {
			return GetActiveScheduleEntries();
		}

		public IReadOnlyList<SyncScheduleEntry> GetAllSchedules() {
			return GetConfiguredScheduleEntries();
		}

		private IReadOnlyList<SyncScheduleEntry> GetActiveScheduleEntries() {
			return GetConfiguredScheduleEntries()
				.Where(entry => entry.Enabled && entry.Recurrence != null && entry.Recurrence.ScheduleType != SyncScheduleType.Never)
				.ToList();
		}

		private List<SyncScheduleEntry> GetConfiguredScheduleEntries() {
			CoreSettings settings = _coreSettingsService.GetCoreSettings();
			// With no configured list, the legacy single-schedule settings are wrapped as one
			// entry with LegacyDefaultId and full scope.
			List<SyncScheduleEntry> entries = settings.SyncSchedules ?? new List<SyncScheduleEntry>();
			if (entries.Count == 0) {
				entries = new List<SyncScheduleEntry> {
					CreateScheduleEntryFromLegacy(settings)
				};
			}

			// With the feature off, only the first entry is used, whether it came from the list or
			// from legacy settings.
			if (!IsMultiScheduleEnabled()) {
				entries = entries.Take(1).ToList();
			}

			// Null entries are removed after Take(1), so a null first entry leaves an empty list
			// when multi-schedule is off.
			return entries.Where(entry => entry != null).ToList();
		}

		private SyncScheduleEntry CreateScheduleEntryFromLegacy(CoreSettings settings) {
			return new SyncScheduleEntry {
				Id = SyncScheduleEntry.LegacyDefaultId,
				Name = "Default schedule",
				Enabled = settings.ScheduleMethod != SyncScheduleType.Never,
				RunMissedOnStartup = settings.RunMissedSyncOnStartup,
				Scope = SyncScope.Full,
				Recurrence = new SyncScheduleModel {
					ScheduleType = settings.ScheduleMethod,
					HourlyInterval = settings.HourlyInterval,
					ScheduleTime = settings.ScheduleTime,
					ScheduleDay = settings.ScheduleDay,
					ScheduleDate = settings.ScheduleDate,
					ScheduleRank = settings.ScheduleRank,
					AddOffsetDay = settings.AddOffsetDay,
					OffsetDay = settings.OffsetDay
				}
			};
		}

		/// <summary>
		/// Returns the date/time of the last sync run for the schedule from registry, falling back to the
		/// global last sync; null if never recorded.
		/// </summary>
		public DateTime? GetLastSyncDate(Guid scheduleId) {
			// The schedule's own value wins. Otherwise the global value is used, so a new schedule
			// inherits the last global run.
			DateTime? scheduleLastSync = GetScheduleOwnLastSyncDate(scheduleId);
			if (scheduleLastSync.HasValue) {
				return scheduleLastSync;
			}

			string lastSyncDateRaw = _registry.GetRegistryValueOrDefault(LastSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
			if (!DateTime.TryParse(lastSyncDateRaw, null, DateTimeStyles.RoundtripKind, out DateTime lastSyncDate)) {
				return null;
			}

			return AsLocalTime(lastSyncDate);
		}

		private DateTime? GetScheduleOwnLastSyncDate(Guid scheduleId) {
			string raw = _registry.GetValueFromSubKey(GetScheduleRegistrySubKey(scheduleId), LastSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
			if (!DateTime.TryParse(raw, null, DateTimeStyles.RoundtripKind, out DateTime lastSync)) {
				return null;
			}

			return AsLocalTime(lastSync);
		}

		/// <summary>
		/// Computes the next sync date from the persisted last sync date and schedule settings.
		/// </summary>
		private DateTime? GetNextSyncDateFromLastSync(DateTime lastSyncDate, CoreSettings settings) {
			// Same rules as the root GetNextSyncDate switch, but a Disabled method yields null
			// instead of reaching the fallback.
			return settings.ScheduleMethod switch {
				SyncScheduleType.Hourly => AsLocalTime(lastSyncDate.AddHours(settings.HourlyInterval)),
				SyncScheduleType.Daily => GetNextDailySync(lastSyncDate, settings),
				SyncScheduleType.Weekly => GetSyncDate(DateTime.Now, settings) switch {
					DateTime candidate when candidate <= lastSyncDate => AsLocalTime(candidate.AddDays(7)),
					var weeklySync => weeklySync,
				},
				SyncScheduleType.DayOfTheNthWeek or SyncScheduleType.Monthly or SyncScheduleType.LastWeekDayOfTheMonth or SyncScheduleType.LastDayOfTheMonth => GetSyncDate(
					lastSyncDate,
					settings),
				SyncScheduleType.Never => null,
				_ => LogDefaultScheduleFallback(lastSyncDate, settings)
			};
		}

		/// <summary>
		/// Logs an unknown schedule method and falls back to one hour after <paramref name="anchor"/>.
		/// </summary>
		private DateTime LogDefaultScheduleFallback(DateTime anchor, CoreSettings settings) {
			_logger.LogWarning($"Unknown schedule method: {settings.ScheduleMethod}. Falling back to Hourly.");
			return AsLocalTime(anchor.AddHours(1));
		}

		private bool IsMultiScheduleEnabled() {
			try {
				// The async flag check is blocked on synchronously. A missing service, a false
				// result or any exception all mean single-schedule mode.
				return _featureManagerService?.GetFeatureEnablement(FeatureFlags.MultiSchedule).GetAwaiter().GetResult() ?? false;
			} catch (Exception ex) {
				_logger.LogDebug("Unable to evaluate MultiSchedule feature flag: " + ex.Message);
				return false;
			}
		}

		private static string GetScheduleRegistrySubKey(Guid scheduleId) {
			return $"{SyncSchedulesRegistrySubKey}\\{scheduleId}";
		}

		/// <summary>
		/// Reads <c>NextSyncDateISO</c> from the registry and returns it only if it is still in the future.
		/// Past values are ignored so the caller recomputes.
		/// </summary>
		private DateTime? GetCachedNextSyncFromRegistry() {
			try {
				string cachedRaw = _registry.GetRegistryValueOrDefault(NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				if (!string.IsNullOrWhiteSpace(cachedRaw) && DateTime.TryParse(cachedRaw, null, DateTimeStyles.RoundtripKind, out DateTime cachedNextSync)) {
					// Forces Local without shifting the value, the same as AsLocalTime.
					cachedNextSync = DateTime.SpecifyKind(cachedNextSync, DateTimeKind.Local);
					if (cachedNextSync <= DateTime.Now) {
						_logger.LogDebug($"Cached NextSyncDateISO ({cachedNextSync:s}) is in the past; recomputing.");
						return null;
					}
					return cachedNextSync;
				}
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				// Opportunistic cache read; skip gracefully when the registry is not accessible.
				LogRegistryCacheSkipped("reading NextSyncDateISO from registry", ex);
			} catch (Exception ex) {
				_logger.LogException("while reading NextSyncDateISO from registry", ex);
			}

			return null;
		}

		private DateTime? GetCachedNextSyncFromRegistry(Guid scheduleId) {
			DateTime? cachedNextSync = GetPersistedNextSyncFromRegistry(scheduleId);
			if (!cachedNextSync.HasValue) {
				return null;
			}

			if (cachedNextSync.Value <= DateTime.Now) {
				_logger.LogDebug($"Cached NextSyncDateISO for schedule {scheduleId} ({cachedNextSync.Value:s}) is in the past; recomputing.");
				return null;
			}

			return cachedNextSync.Value;
		}

		private DateTime? GetPersistedNextSyncFromRegistry(Guid scheduleId) {
			try {
				string cachedRaw = _registry.GetValueFromSubKey(GetScheduleRegistrySubKey(scheduleId), NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				if (!string.IsNullOrWhiteSpace(cachedRaw) && DateTime.TryParse(cachedRaw, null, DateTimeStyles.RoundtripKind, out DateTime cachedNextSync)) {
					return AsLocalTime(cachedNextSync);
				}
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				LogRegistryCacheSkipped($"reading NextSyncDateISO for schedule {scheduleId}", ex);
			} catch (Exception ex) {
				_logger.LogException($"while reading NextSyncDateISO for schedule {scheduleId}", ex);
			}

			return null;
		}

		/// <summary>
		/// Persisted <c>NextSyncDateISO</c> in the legacy/default root location - the value used in
		/// the single-schedule (multi-schedule disabled) mode.
		/// </summary>
		private DateTime? GetPersistedRootNextSyncFromRegistry() {
			try {
				string cachedRaw = _registry.GetRegistryValueOrDefault(NextSyncDateRegistryKey, string.Empty, RegistryBaseKey.LocalMachine);
				if (!string.IsNullOrWhiteSpace(cachedRaw) && DateTime.TryParse(cachedRaw, null, DateTimeStyles.RoundtripKind, out DateTime cachedNextSync)) {
					return AsLocalTime(cachedNextSync);
				}
			} catch (Exception ex) when (IsRegistryAccessDenied(ex)) {
				LogRegistryCacheSkipped("reading root NextSyncDateISO", ex);
			} catch (Exception ex) {
				_logger.LogException("while reading root NextSyncDateISO", ex);
			}

			return null;
		}

		/// <summary>
		/// Registry writes legitimately fail for unelevated callers (the UI checking or priming the
		/// schedule) - that is expected and not an application failure.
		/// </summary>
		private static bool IsRegistryAccessDenied(Exception ex) {
			// The whole InnerException chain is walked, so an access error wrapped by the registry
			// provider is still recognized.
			for (Exception? current = ex; current != null; current = current.InnerException) {
				if (current is SecurityException || current is UnauthorizedAccessException) {
					return true;
				}
			}

			return false;
		}

		private void LogRegistryCacheSkipped(string action, Exception ex) {
			_logger.LogDebug($"Skipped {action} because the registry was not accessible (the caller is most likely not elevated): {ex.GetType().Name}: {ex.Message}");
		}

		/// <summary>
		/// Calculates daily scheduled sync date.
		/// Always records the unrandomized slot as the original schedule date.
		/// </summary>
		/// <param name="applyRandomization">
		/// Only the authoritative schedule path (<see cref="GetSyncDate"/>) randomizes the date.
		/// Non-mutating queries (<see cref="GetSchedulePreview"/>, occurrence expansion) must pass <c>false</c> so daily slots stay on deterministic clock times.
		/// </param>
		private DateTime GetDailySync(DateTime startingAt, CoreSettings settings, bool applyRandomization = true, DateTime? lastSyncDate = null) {
			// Seconds in ScheduleTime are dropped, so slots always fall on whole minutes.
			TimeSpan daySpan = new(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0);
			DateTime newSyncDate = startingAt.Date.Add(daySpan);

			// The day's slot already passed or already ran: advance to the next day.
			if (DateTime.Compare(newSyncDate, startingAt) <= 0 || IsDailySlotConsumed(newSyncDate, lastSyncDate)) {
				newSyncDate = newSyncDate.AddDays(1);
			}

			// Recorded before randomization, so GetOriginalScheduleDate reports the exact clock
			// slot.
			_originalSyncDate = AsLocalTime(newSyncDate);

			if (applyRandomization) {
				return RandomizeTime(newSyncDate) is DateTime randomized ? randomized : AsLocalTime(newSyncDate);
			}

			return AsLocalTime(newSyncDate);
		}

		/// <summary>
		/// Calculates sync date for nth day of week of the month. [e.g. Monday on fourth week]
		/// </summary>
		/// <param name="startingAt">Reference date for the calculation</param>
		/// <param name="settings">Schedule settings containing day, rank, and time configuration</param>
		/// <returns>Next scheduled sync date for the nth weekday of the month</returns>
		private DateTime GetDayOfNthWeekSync(DateTime startingAt, CoreSettings settings) {
			DateTime date = startingAt.Date;
			DateTime newSyncDate = date.Add(new TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0));
			//will return the next scheduled day of week of the month. ex: the second monday, fourth friday etc.
			DateTime scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, settings.ScheduleRank, newSyncDate);
			if (settings.AddOffsetDay) {
				//adding the offset day to the scheduleDayOfWeek will produce the nth scheduleDayOfWeek + offset day. ex: the seconnd friday plus 3 days = Monday
				scheduleDayOfWeek = scheduleDayOfWeek.AddDays(settings.OffsetDay);
			}

			// An offset can push the date past startingAt or into the next month. The comparison
			// is made after the offset so that the offset date, not the bare weekday, decides
			// whether this month's run is still ahead.
			if (DateTime.Compare(scheduleDayOfWeek, startingAt) <= 0) {
				//if the newSyncDate is before or equal the startingAt then get a new date for next month
				scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(scheduleDayOfWeek.AddMonths(1), settings.ScheduleDay, settings.ScheduleRank, settings.ScheduleTime);
				if (settings.AddOffsetDay) {
					scheduleDayOfWeek = scheduleDayOfWeek.AddDays(settings.OffsetDay);
				}
			}

			// no randomization
			return AsLocalTime(scheduleDayOfWeek);
		}

		/// <summary>
		/// Calculates sync date for the last day of the month.
		/// </summary>
		/// <param name="startingAt">Reference date for the calculation</param>
		/// <param name="settings">Schedule settings containing time configuration</param>
		/// <returns>Last day of current month at the scheduled time, or next month&apos;s last day if current date/time is past that time</returns>
		private DateTime GetLastDayOfMonthSync(DateTime startingAt, CoreSettings settings) {
			// The last day comes from DaysInMonth, so February yields 28 or 29 and no clamping is
			// needed.
			int daysInMonth = DateTime.DaysInMonth(startingAt.Year, startingAt.Month);
			//set the time to midnight on the last day of the month
			DateTime date = new(startingAt.Year, startingAt.Month, daysInMonth, 0, 0, 0, DateTimeKind.Local);
			//add the schedule time to the midnight date
			DateTime newSyncDate = date.Add(new TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0));

			//if the newSyncDate is before or equal the startingAt then get a new date for next month
			if (DateTime.Compare(newSyncDate, startingAt) <= 0) {
				// AddMonths only selects the next month here. The day is then rebuilt from that
				// month's DaysInMonth, so 30 April moves to 31 May, not 30 May.
				DateTime newStartingAt = newSyncDate.AddMonths(1);
				daysInMonth = DateTime.DaysInMonth(newStartingAt.Year, newStartingAt.Month);
				//set the time to midnight on the last day of the month
				date = new DateTime(newStartingAt.Year, newStartingAt.Month, daysInMonth, 0, 0, 0, DateTimeKind.Local);
				//add the schedule time to the midnight date
				newSyncDate = date.Add(new TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0));
			}

			// no randomization
			return newSyncDate;
		}

		/// <summary>
		/// Calculates sync date for the last week day of the month.
		/// If the last calculated occurrence falls into the following month, the previous occurrence is used instead.
		/// </summary>
		/// <param name="startingAt">Reference date for the calculation</param>
		/// <param name="settings">Schedule settings containing day and time configuration</param>
		/// <returns>Last occurrence of the scheduled weekday in the month</returns>
		private DateTime GetLastWeekDayOfMonthSync(DateTime startingAt, CoreSettings settings) {
			DateTime date = startingAt.Date;
			//add the schedule time to today's date
			DateTime newSyncDate = date.Add(new TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0));
			//will return the next scheduled day of week of the month. ex: the second monday, fourth friday etc.
			// Get 4th occurrence (is last) - check if it's in the current month
			DateTime scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, 4, newSyncDate);
			if (scheduleDayOfWeek.Month != startingAt.Month) {
				// is last set and we calculated the 4th week on a 5 week month and it's in next month
				scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, 3, newSyncDate);
			}

			if (DateTime.Compare(scheduleDayOfWeek, startingAt) <= 0) {
				//if the newSyncDate is before or equal the startingAt then get a new date for next month
				startingAt = new DateTime(startingAt.Year, startingAt.Month, 1, startingAt.Hour, startingAt.Minute, 0, DateTimeKind.Local);
				startingAt = startingAt.AddMonths(1);
				scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, 4, newSyncDate);
				if (scheduleDayOfWeek.Month != startingAt.Month) {
					// sanity check is last set and we calculated the 4th week on a month with only 4 weeks and it's in next month
					scheduleDayOfWeek = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, 3, newSyncDate);
				}
			}

			// no randomization
			return AsLocalTime(scheduleDayOfWeek);
		}

		/// <summary>
		/// Calculates monthly sync date on a calendar day (1-31). Clamps to month end when the day does not exist (e.g. 31 Feb).
		/// </summary>
		private DateTime GetMonthlySync(DateTime startingAt, CoreSettings settings) {
			int daysInMonth = DateTime.DaysInMonth(startingAt.Year, startingAt.Month);
			DateTime newSyncDate;
			// A ScheduleDate beyond the month length clamps to the last day. ScheduleDate 31 in
			// February gives 28 or 29 February.
			if (settings.ScheduleDate <= daysInMonth) {
				newSyncDate = new DateTime(startingAt.Year, startingAt.Month, settings.ScheduleDate, settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0, DateTimeKind.Local);
			} else {
				newSyncDate = new DateTime(startingAt.Year, startingAt.Month, daysInMonth, settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0, DateTimeKind.Local);
			}

			if (DateTime.Compare(newSyncDate, startingAt) <= 0) {
				newSyncDate = newSyncDate.AddMonths(1);
				// AddMonths clamps too. From 28 Feb, clamped from 31, it gives 28 Mar, and because
				// 28 < 31 the day is rebuilt to 31 Mar. A date that was not clamped keeps its day.
				if (newSyncDate.Day < settings.ScheduleDate) {
					daysInMonth = DateTime.DaysInMonth(newSyncDate.Year, newSyncDate.Month);
					if (settings.ScheduleDate <= daysInMonth) {
						newSyncDate = new DateTime(newSyncDate.Year, newSyncDate.Month, settings.ScheduleDate, newSyncDate.Hour, newSyncDate.Minute, 0, DateTimeKind.Local);
					} else {
						newSyncDate = new DateTime(newSyncDate.Year, newSyncDate.Month, daysInMonth, newSyncDate.Hour, newSyncDate.Minute, 0, DateTimeKind.Local);
					}
				}
			}

			return newSyncDate;
		}

		/// <summary>
		/// Rejects cached daily schedule dates that lie beyond tomorrow's slot or do not match the
		/// configured wall-clock time.
		/// The randomization tolerance is applied so a legitimately randomized cached value
		/// (e.g. 11:59:32 for a configured 12:00) is not mistaken for stale data.
		/// </summary>
		private static bool IsCachedDailySyncStale(DateTime cachedNextSync, CoreSettings settings) {
			if (settings.ScheduleMethod != SyncScheduleType.Daily) {
				return false;
			}

			TimeSpan configuredTime = new(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0);
			// The latest valid daily value is tomorrow's slot plus the maximum positive
			// randomization. Anything later comes from another schedule.
			DateTime latestLegitimateSync = DateTime.Now.Date.AddDays(1).Add(configuredTime).AddSeconds(RandomizationRangeSeconds);
			if (cachedNextSync > latestLegitimateSync) {
				return true;
			}

			double secondsFromConfiguredTime = Math.Abs((cachedNextSync.TimeOfDay - configuredTime).TotalSeconds);
			// The difference wraps around midnight. A configured 00:02 and a cached 23:59:00
			// differ by 180 s, not 86,220 s, so a value randomized across midnight is not flagged.
			secondsFromConfiguredTime = Math.Min(secondsFromConfiguredTime, TimeSpan.FromDays(1).TotalSeconds - secondsFromConfiguredTime);
			return secondsFromConfiguredTime > RandomizationRangeSeconds;
		}

		/// <summary>
		/// A daily slot counts as consumed when (randomized) sync time ran at or after that slot tick, where
		/// randomization may shift the run up to <see cref="RandomizationRangeSeconds"/> before the slot.
		/// </summary>
		private static bool IsDailySlotConsumed(DateTime slot, DateTime? lastSyncDate) {
			// Last sync at 11:56 consumes a 12:00 slot, because it is at or after 11:55. Last sync
			// at 11:54 does not.
			return lastSyncDate.HasValue && lastSyncDate.Value >= slot.AddSeconds(-RandomizationRangeSeconds);
		}

		/// <summary>
		/// Computes the next daily sync from the prior run. Today's configured slot is used while it is still
		/// ahead and not consumed by the last run; otherwise the schedule advances to the next day.
		/// </summary>
		private DateTime GetNextDailySync(DateTime lastSyncDate, CoreSettings settings) {
			TimeSpan scheduleTime = new(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0);
			// The slot is always built from today's date, not from lastSyncDate. The last run
			// matters only through the consumed check.
			DateTime todaySlot = AsLocalTime(DateTime.Now.Date.Add(scheduleTime));
			DateTime candidate;
			// Today's slot is used only while it is still ahead and not already run. Otherwise
			// tomorrow's slot is always used, however long ago the last run was.
			if (todaySlot > DateTime.Now && !IsDailySlotConsumed(todaySlot, lastSyncDate)) {
				candidate = todaySlot;
			} else {
				candidate = todaySlot.AddDays(1);
			}

			_originalSyncDate = candidate;
			if (RandomizeTime(candidate) is DateTime randomized) {
				return randomized;
			}

			return AsLocalTime(candidate);
		}

		/// <summary>
		/// Calculates the date of a weekday in the given week rank of a month.
		/// </summary>
		/// <param name="nextDate">Date whose month is used for the calculation</param>
		/// <param name="day">The day of week to find</param>
		/// <param name="weekRank">Number of weeks after the first occurrence of the day</param>
		/// <param name="time">Time of day for sync</param>
		/// <returns>Scheduled sync date for the weekday in the requested week of the month</returns>
		private DateTime GetNthDayOfTheWeekForMonth(DateTime nextDate, DayOfWeek day, int weekRank, DateTime time) {
			try {
				int year = nextDate.Year;
				int month = nextDate.Month;

				// Only the Hour and Minute of time are used. Seconds are set to zero.
				DateTime firstOfMonthDate = new(year, month, 1, time.Hour, time.Minute, 0, DateTimeKind.Local);
				// Steps back to the Sunday on or before the 1st, which can fall in the previous
				// month.
				DateTime firstOfWeekDate = firstOfMonthDate.AddDays(-(int)firstOfMonthDate.DayOfWeek);

				DateTime calcDate = firstOfWeekDate.AddDays((int)day);
				// If the weekday in that first week lies before the 1st, move one week on.
				// calcDate is now the first occurrence in the month. For a month starting on
				// Wednesday, Monday moves from the previous month to the 6th.
				if (calcDate.Month != month) {
					calcDate = calcDate.AddDays(7);
				}

				// weekRank 0 is the first occurrence. Rank 4 can overflow into the next month, and
				// callers check for that.
				calcDate = calcDate.AddDays(7 * weekRank);
				return calcDate;
			} catch (Exception ex) {
				_logger.LogException($"while calculating Nth day of week. StartingDate = {nextDate.Month}/{nextDate.Year} day = {day} of the {weekRank} week", ex);
				// On failure the input date is returned unchanged, without applying the schedule
				// time.
				return AsLocalTime(nextDate);
			}
		}

		/// <summary>
		/// Gets the schedule day for the following week.
		/// </summary>
		/// <param name="firstDate">Base date to calculate from</param>
		/// <param name="dayOfWeek">Target day of week (e.g., Monday, Tuesday)</param>
		/// <returns>Date of the specified weekday in the following week</returns>
		private DateTime GetScheduleDayNextWeek(DateTime firstDate, DayOfWeek dayOfWeek) {
			// the week always starts on Sunday no matter what day initially set
			List<DateTime> firstWeek = GetWeekDates(firstDate);
			// get the first date for the current week and with this pass the following week
			List<DateTime> secondWeek = GetWeekDates(firstWeek[0].AddDays(7));
			// pick the schedule day from the following week
			DateTime AddTime = secondWeek[(int)dayOfWeek];
			// return the schedule day of the following week
			return AsLocalTime(AddTime);
		}

		/// <summary>
		/// Core calculation of the next sync date/time that may or may not apply the randomization.
		/// </summary>
		/// <param name="lastSyncDate">Optional consumed-run anchor forwarded to the daily slot starter.</param>
		private DateTime? GetSyncDateInternal(DateTime startingAt, CoreSettings settings, bool applyRandomization, DateTime? lastSyncDate = null) {
			try {
				switch (settings.ScheduleMethod) {
				case SyncScheduleType.Never:
					return null;
				case SyncScheduleType.Hourly:
					// Hourly steps from startingAt with no clamp on HourlyInterval. An interval of
					// 0 returns startingAt itself.
					return AsLocalTime(startingAt.AddHours(settings.HourlyInterval));

				case SyncScheduleType.Daily:
					return GetDailySync(startingAt, settings, applyRandomization, lastSyncDate);

				case SyncScheduleType.Weekly:
					return GetWeeklySync(startingAt, settings);

				case SyncScheduleType.Monthly:
					return GetMonthlySync(startingAt, settings);

				case SyncScheduleType.DayOfTheNthWeek:
					return GetDayOfNthWeekSync(startingAt, settings);

				case SyncScheduleType.LastWeekDayOfTheMonth:
					return GetLastWeekDayOfMonthSync(startingAt, settings);

				case SyncScheduleType.LastDayOfTheMonth:
					return GetLastDayOfMonthSync(startingAt, settings);

				default:
					_logger.LogWarning($"Unknown schedule method: {settings.ScheduleMethod}. Falling back to Hourly.");
					// Unknown types and calculation failures both fall back to one hour after
					// startingAt, so a non-Disabled type never yields null.
					return AsLocalTime(startingAt.AddHours(1));
				}
			} catch (Exception ex) {
				_logger.LogException("while computing schedule date", ex);
				return AsLocalTime(startingAt.AddHours(1));
			}
		}

		/// <summary>
		/// Gets all dates for a week [sunday - saturday] containing the date provided.
		/// </summary>
		/// <param name="day">Reference date to get week dates for</param>
		/// <returns>List of dates from Sunday through Saturday</returns>
		private List<DateTime> GetWeekDates(DateTime day) {
			List<DateTime> model = new();
			int currentDay = (int)day.DayOfWeek;
			// DayOfWeek counts Sunday as 0, so subtracting it lands on the Sunday that starts the
			// week.
			DateTime start = day.AddDays(-currentDay);
			// add sunday first
			model.Add(start);
			for (int i = 1; i <= 6; i++) {
				model.Add(start.AddDays(i));
			}
			return model;
		}

		/// <summary>
		///Logic to determine the next sync date for a schedule setup for day of the week.
		/// The method will determine if the weekday has passed... if yes... then we drill into the week
		/// of the following date starting on Sunday to get the desired days date.
		/// </summary>
		/// <param name="startingAt">Starting point to find next window date</param>
		/// <param name="settings">Schedule settings containing day and time data</param>
		/// <returns>Next date to schedule next sync for the day of week</returns>
		private DateTime GetWeeklySync(DateTime startingAt, CoreSettings settings) {
			TimeSpan daySpan = new(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0);
			DateTime newSyncDate = startingAt.Date.Add(daySpan);

			// DayOfWeek is compared numerically with Sunday as 0. A Saturday schedule is therefore
			// never "passed" before Saturday.
			if (startingAt.DayOfWeek == settings.ScheduleDay) {
				// Same calendar weekday: later today uses today's clock time; otherwise step a full week.
				if (newSyncDate.Subtract(startingAt).TotalSeconds > 0) {
					return AsLocalTime(newSyncDate);
				}
				return GetScheduleDayNextWeek(newSyncDate, settings.ScheduleDay);
			}

			if (startingAt.DayOfWeek > settings.ScheduleDay) {
				// day has passed, so go to next week and insert sync day
				return GetScheduleDayNextWeek(newSyncDate, settings.ScheduleDay);
			}

			// Schedule day is still ahead this week.
			return AsLocalTime(newSyncDate.AddDays((int)settings.ScheduleDay - (int)startingAt.DayOfWeek));
		}
		/// <summary>
		/// Shared across instances, and every use is locked in RandomizeTime.
		/// </summary>
		private static readonly Random _random = new();
	}
}
