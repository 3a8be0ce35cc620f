/*
 * Describes scheduled syncs and what each one covers. SyncScope limits a sync by targets, sources,
 * tenant ids and a priority-only flag, and Union merges the scopes of schedules that fire together
 * so one run covers all of them. SyncScheduleEntry pairs a recurrence with a scope and run
 * settings, and ScheduledSyncOccurrence groups the entries due at one time with their merged scope
 * and date. Each Clone builds new lists and nested objects, so a copy can be edited without
 * changing the source.
 */
using System;
using System.Linq;
using static PelbeFen.Enums;

namespace TordeNia
{
    /// <summary>
    /// Scope a scheduled sync covers. An empty Intune tenant list means "all tenants".
    /// The default scope is the full sync.
    /// </summary>
    public class SyncScope
    {
        /// <summary>
        /// Union ORs these values across scopes, so they are treated as combinable flags.
        /// </summary>
        public PublishTargets Targets { get; set; } = PublishTargets.All;
        public SyncSourceFilter Sources { get; set; } = SyncSourceFilter.All;
        public System.Collections.Generic.List<string> IntuneTenantIds { get; set; } = new System.Collections.Generic.List<string>();
        public bool PriorityOnly { get; set; }

        // True when this scope covers everything the engine syncs.
        public bool IsFullScope => Targets == PublishTargets.All && Sources == SyncSourceFilter.All && (IntuneTenantIds == null || IntuneTenantIds.Count == 0) && !PriorityOnly;

        /// <summary>
        /// Builds a new instance on each access, so a caller that changes the returned scope does
        /// not alter any other default.
        /// </summary>
        public static SyncScope Full => new SyncScope();

        /// <summary>
        /// A null sequence, one holding only nulls, or any full-scope member yields Full. Otherwise
        /// targets and sources are ORed, tenant ids are merged, and priority-only holds only if
        /// every scope has it: a priority-only scope joined with a normal one gives a normal scope.
        /// </summary>
        public static SyncScope Union(System.Collections.Generic.IEnumerable<SyncScope> scopes)
        {
            if (scopes == null)
            {
                return Full;
            }

            var list = new System.Collections.Generic.List<SyncScope>();
            foreach (var scope in scopes)
            {
                if (scope != null)
                {
                    list.Add(scope);
                }
            }

            // One full scope already covers everything, so merging the rest could not widen it.
            if (list.Count == 0 || list.Exists(scope => scope.IsFullScope))
            {
                return Full;
            }

            return new SyncScope
            {
                Targets = list.Aggregate(PublishTargets.None, (current, scope) => current | scope.Targets),
                Sources = list.Aggregate(SyncSourceFilter.None, (current, scope) => current | scope.Sources),
                IntuneTenantIds = UnionList(list.Select(scope => scope.IntuneTenantIds)),
                // Only narrow to priority-only when every contributing scope is priority-only.
                PriorityOnly = list.TrueForAll(scope => scope.PriorityOnly),
            };
        }

        /// <summary>
        /// A null tenant list becomes an empty one, which still reads as all tenants.
        /// </summary>
        public SyncScope Clone()
        {
            return new SyncScope
            {
                Targets = Targets,
                Sources = Sources,
                IntuneTenantIds = IntuneTenantIds == null ? new System.Collections.Generic.List<string>() : new System.Collections.Generic.List<string>(IntuneTenantIds),
                PriorityOnly = PriorityOnly,
            };
        }

        /// <summary>
        /// Any null or empty list wins outright as all tenants. Otherwise blank ids are dropped and
        /// duplicates are removed ignoring case, keeping the first spelling in order of appearance:
        /// [a] and [A, b] merge to [a, b]. If every id is blank the result is empty, which also
        /// means all tenants.
        /// </summary>
        private static System.Collections.Generic.List<string> UnionList(System.Collections.Generic.IEnumerable<System.Collections.Generic.List<string>> lists)
        {
            // A null sequence becomes an empty list, which leads to an empty result, that is, all
            // tenants.
            var materialized = lists == null ? null : new System.Collections.Generic.List<System.Collections.Generic.List<string>>(lists);
            var safeLists = materialized ?? new System.Collections.Generic.List<System.Collections.Generic.List<string>>();
            if (safeLists.Exists(list => list == null || list.Count == 0))
            {
                // An empty or null tenant list means "all tenants"; the union of any scope with it is "all tenants" too.
                return new System.Collections.Generic.List<string>();
            }

            var merged = new System.Collections.Generic.List<string>();
            foreach (var list in safeLists)
            {
                foreach (var value in list)
                {
                    if (!string.IsNullOrWhiteSpace(value) && !merged.Contains(value, System.StringComparer.OrdinalIgnoreCase))
                    {
                        merged.Add(value);
                    }
                }
            }

            return merged;
        }
    }

    public class SyncScheduleEntry
    {
        public const int NameMaxLength = 64;
        public const int MaxCount = 50;
        /// <summary>
        /// A fresh identifier for each new entry; Clone carries it over so the copy keeps the same
        /// identity.
        /// </summary>
        public System.Guid Id { get; set; } = System.Guid.NewGuid();
        public string Name { get; set; } = "Default schedule";
        public bool Enabled { get; set; } = true;
        public SyncScheduleModel Recurrence { get; set; } = new SyncScheduleModel();
        public SyncScope Scope { get; set; } = SyncScope.Full;
        public bool RunMissedOnStartup { get; set; }
        public ScheduleOverlapBehavior OverlapBehavior { get; set; }
        public DateTime? LastRunUtc { get; set; }

        /// <summary>
        /// Fixed identifier, unlike the random Id given to each new entry.
        /// </summary>
        public static readonly System.Guid LegacyDefaultId = new System.Guid("5c3f1d0e-7a2b-4e61-9f0a-1d2c3b4a5e60");

        /// <summary>
        /// Recurrence is copied property by property into a new model, so a property added to
        /// SyncScheduleModel keeps its default in the copy until it is listed here. A null
        /// recurrence becomes a default model and a null scope becomes Full.
        /// </summary>
        public SyncScheduleEntry Clone()
        {
            return new SyncScheduleEntry
            {
                Id = Id,
                Name = Name,
                Enabled = Enabled,
                Recurrence = Recurrence == null ? new SyncScheduleModel() : new SyncScheduleModel
                {
                    ScheduleType = Recurrence.ScheduleType,
                    HourlyInterval = Recurrence.HourlyInterval,
                    ScheduleTime = Recurrence.ScheduleTime,
                    ScheduleDay = Recurrence.ScheduleDay,
                    ScheduleDate = Recurrence.ScheduleDate,
                    ScheduleRank = Recurrence.ScheduleRank,
                    OffsetDay = Recurrence.OffsetDay,
                    AddOffsetDay = Recurrence.AddOffsetDay,
                    LaunchConfigManagerSupSync = Recurrence.LaunchConfigManagerSupSync,
                    RunMissedSyncOnStartup = Recurrence.RunMissedSyncOnStartup,
                    EnableSyncPriority = Recurrence.EnableSyncPriority,
                    SyncPriorityMinimumSeverity = Recurrence.SyncPriorityMinimumSeverity,
                    SyncPriorityMinimumCveCount = Recurrence.SyncPriorityMinimumCveCount,
                },
                Scope = Scope == null ? SyncScope.Full : Scope.Clone(),
                RunMissedOnStartup = RunMissedOnStartup,
                OverlapBehavior = OverlapBehavior,
                LastRunUtc = LastRunUtc,
            };
        }
    }

    /// <summary>
    /// Schedules that are due together, the unioned scope they cover and the next sync date.
    /// </summary>
    public class ScheduledSyncOccurrence
    {
        public System.Collections.Generic.IReadOnlyList<SyncScheduleEntry> Entries { get; set; } = new System.Collections.Generic.List<SyncScheduleEntry>();
        public DateTime NextSyncDate { get; set; }
        public SyncScope Scope { get; set; } = SyncScope.Full;

        /// <summary>
        /// Builds a new list on each read, in the same order as Entries.
        /// </summary>
        public System.Collections.Generic.IReadOnlyList<System.Guid> ScheduleIds => System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(Entries, (SyncScheduleEntry entry) => entry.Id));
    }
}
