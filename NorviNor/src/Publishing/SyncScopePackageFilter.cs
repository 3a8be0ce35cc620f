/*
 * Narrows a package list to the packages a scoped sync run should handle. Filter drops null
 * packages, keeps everything when the scope is null or full, and otherwise keeps only packages
 * that IsIncluded accepts. IsIncluded needs both a source match and, for priority-only scopes, a
 * pass on each active severity or CVE threshold. The overloads without options use
 * PublishPriorityOptions.Default. The class has no instance state, so the shared Instance can
 * serve every caller.
 */
using static PelbeFen.Enums;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace NorviNor.Publishing
{
    public sealed class SyncScopePackageFilter
    {
        public static readonly SyncScopePackageFilter Instance = new SyncScopePackageFilter();

        public List<Package> Filter(IEnumerable<Package> packages, SyncScope scope) =>
        Filter(packages, scope, PublishPriorityOptions.Default);

        public List<Package> Filter(
            IEnumerable<Package> packages,
            SyncScope scope,
            PublishPriorityOptions priorityOptions,
            VelverenLogger logger = null)
        {
            if (packages == null)
            {
                return new List<Package>();
            }

            var allPackages = packages.Where(package => package != null).ToList();
            if (scope == null || scope.IsFullScope)
            {
                return allPackages;
            }

            // Where keeps the input order, and the logger, when given, receives one debug line for
            // each package excluded by the priority check.
            return allPackages.Where(package => IsIncluded(package, scope, priorityOptions, logger)).ToList();
        }

        public bool IsIncluded(Package package, SyncScope scope) =>
        IsIncluded(package, scope, PublishPriorityOptions.Default);

        public bool IsIncluded(
            Package package,
            SyncScope scope,
            PublishPriorityOptions priorityOptions,
            VelverenLogger logger = null)
        {
            if (package == null)
            {
                return false;
            }

            if (scope == null || scope.IsFullScope)
            {
                return true;
            }

            return MatchesSource(package, scope.Sources) && MatchesPriority(package, scope.PriorityOnly, priorityOptions, logger);
        }

        private static bool MatchesSource(Package package, SyncSourceFilter sources)
        {
            // All and None both mean no source restriction, so a scope with no source bits set
            // does not exclude every package.
            if (sources == SyncSourceFilter.All
                || sources == SyncSourceFilter.None)
            {
                return true;
            }

            // Any source other than the catalog or a customer product is WinGet.
            var sourceFlag = package.Source == PackageSource.VELVEREN
            ? SyncSourceFilter.Catalog
            : package.Source == PackageSource.Customer
            ? SyncSourceFilter.Custom
            : SyncSourceFilter.WinGet;

            // Each package maps to exactly one flag, so a Catalog|Custom filter rejects a WinGet
            // package and accepts a catalog one.
            return (sources & sourceFlag) == sourceFlag;
        }

        /// <summary>
        /// Priority-only package filter. A package qualifies when it meets every active trigger: its
        /// severity is at or above the configured minimum and its CVE count is at or above the configured
        /// minimum. When no trigger is active every package qualifies.
        /// </summary>
        private static bool MatchesPriority(
            Package package,
            bool priorityOnly,
            PublishPriorityOptions priorityOptions,
            VelverenLogger logger)
        {
            if (!priorityOnly)
            {
                return true;
            }

            var severityActive = priorityOptions.SeverityTriggerActive;
            var cveActive = priorityOptions.CveTriggerActive;
            // A priority-only scope with neither trigger active filters nothing, so the package is
            // kept without reading its severity or CVEs.
            if (!severityActive && !cveActive)
            {
                return true;
            }

            var severity = SeverityCvePriorityStrategy.ParseSeverity(Convert.ToString(package.Sdp?.SecurityRating));
            var cveCount = CountCves(package);
            // An inactive trigger always passes. Example: with only the severity trigger active, a
            // package at or above the minimum severity is kept even with zero CVEs.
            var severityPass = !severityActive || severity >= priorityOptions.MinimumSeverity;
            var cvePass = !cveActive || cveCount >= priorityOptions.MinimumCveCount;
            var matched = severityPass && cvePass;
            if (!matched && logger != null)
            {
                var packageLabel = package.Sdp?.Title ?? package.MatchingSearchPattern?.Product ?? "<unknown>";
                logger.LogDebug(
                $"Excluded '{packageLabel}' from priority-only sync: severity={severity}, cveCount={cveCount}, " +
                $"minimumSeverity={priorityOptions.MinimumSeverity}, minimumCveCount={priorityOptions.MinimumCveCount}");
            }

            return matched;
        }

        private static int CountCves(Package package)
        {
            var cves = package?.Sdp?.CommonVulnerabilitiesIds;
            // Null or whitespace ids are not counted, and a missing Sdp or id list counts as 0;
            // Cast<string> throws if the list holds any element that is not a string.
            return cves?.Cast<string>().Count(cve => !string.IsNullOrWhiteSpace(cve)) ?? 0;
        }
    }
}
