/*
 * Narrows a package list to a run's scope using its source flags and its priority-only switch.
 * Filter drops null packages, returns the rest unchanged for a null or full scope, and otherwise
 * keeps the packages that IsIncluded accepts. IsIncluded requires both the source check and the
 * priority check to pass; the priority check scores each package from its security rating and its
 * count of CVE IDs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PelbeFen;
using TordeNia;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Run-level package scope filter. Handles the publish-level scope fields
    /// (Sources, PriorityOnly); a full scope lets every non-null package through.
    /// </summary>
    public sealed class SyncScopePackageFilter
    {
        /// <summary>
        /// Shared instance; the class holds no fields, so one instance serves every caller.
        /// </summary>
        public static readonly SyncScopePackageFilter Instance = new SyncScopePackageFilter();

        public List<Package> Filter(IEnumerable<Package> packages, SyncScope scope)
        {
            return Filter(packages, scope, PublishPriorityOptions.Default);
        }

        public List<Package> Filter(IEnumerable<Package> packages, SyncScope scope, PublishPriorityOptions priorityOptions)
        {
            if (packages == null) return new List<Package>();
            // Nulls are removed before the full-scope shortcut, so even a full scope returns a new
            // list without null entries.
            var source = packages.Where(p => p != null).ToList();
            if (scope == null || scope.IsFullScope) return source;
            return source.Where(p => IsIncluded(p, scope, priorityOptions)).ToList();
        }

        public bool IsIncluded(Package package, SyncScope scope)
        {
            return IsIncluded(package, scope, PublishPriorityOptions.Default);
        }

        public bool IsIncluded(Package package, SyncScope scope, PublishPriorityOptions priorityOptions)
        {
            if (package == null) return false;
            if (scope == null || scope.IsFullScope) return true;
            if (!MatchesSource(package, scope.Sources)) return false;
            if (!MatchesPriority(package, scope.PriorityOnly, priorityOptions)) return false;
            return true;
        }

        private static bool MatchesSource(Package package, SyncSourceFilter sources)
        {
            // Treats None the same as All, so a scope that sets no source flags does not narrow by
            // source.
            if (sources == SyncSourceFilter.None || sources == SyncSourceFilter.All) return true;
            SyncSourceFilter packageFlag;
            switch (package.Source)
            {
                case PelbeFen.Enums.PackageSource.Winget: packageFlag = SyncSourceFilter.Winget; break;
                case PelbeFen.Enums.PackageSource.Dmg: packageFlag = SyncSourceFilter.Dmg; break;
                // Any source other than Winget or Dmg is matched against the Local flag.
                default: packageFlag = SyncSourceFilter.Local; break;
            }
            return (sources & packageFlag) == packageFlag;
        }

        private static bool MatchesPriority(Package package, bool priorityOnly, PublishPriorityOptions priorityOptions)
        {
            if (!priorityOnly) return true;
            // Priority scoring is switched on here whatever the caller's options say; only their
            // severity and CVE thresholds are carried over.
            var options = new PublishPriorityOptions(true, priorityOptions.MinimumSeverity, priorityOptions.MinimumCveCount);
            var severity = SeverityCvePriorityStrategy.ParseSeverity(Convert.ToString(package.Sdp?.SecurityRating));
            var score = SeverityCvePriorityStrategy.ComputeScore(severity, CountCves(package), options);
            // A package is kept only when its score is above zero.
            return score > 0;
        }

        private static int CountCves(Package package)
        {
            var cveCollection = package?.Sdp?.CommonVulnerabilitiesIds;
            // Counts only non-blank entries, so blank or whitespace CVE IDs add nothing to the
            // score.
            return cveCollection == null
                ? 0
                : cveCollection.Cast<string>().Count(cve => !string.IsNullOrWhiteSpace(cve));
        }
    }
}
