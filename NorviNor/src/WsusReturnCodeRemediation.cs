using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.UpdateServices.Administration;
using TorriLor;
using TordeNia;

namespace NorviNor
{
    /// <summary>
    /// Aligns the return codes of a published WSUS EXE update with the codes expected for it: the
    /// configured return codes, or the standardized codes of the catalog package when none are configured.
    /// </summary>
    public static class WsusReturnCodeRemediation
    {
        /// <summary>
        /// Remediation runs only for a published update that is neither declined, superseded nor
        /// waiting for a republish.
        /// </summary>
        public static bool ShouldRemediate(bool isPublished, bool isDeclined, bool isSuperseded, bool republishRequested)
        {
            return isPublished && !isDeclined && !isSuperseded && !republishRequested;
        }

        /// <summary>
        /// Returns the codes a published, installable EXE must be detectable over, or null when they
        /// cannot be derived: the catalog update is not an EXE, or a configured code is missing or
        /// listed more than once.
        /// </summary>
        /// <param name="catalogSdp">The SDP fetched from the catalog.</param>
        /// <param name="configuredReturnCodes">The return codes configured for the update.</param>
        public static IList<ReturnCode> GetExpectedReturnCodes(SoftwareDistributionPackage catalogSdp, IEnumerable<ReturnCodeEntry> configuredReturnCodes)
        {
            // Only the first installable item is checked, and a null catalog package also yields
            // null.
            if (!(catalogSdp?.InstallableItems.FirstOrDefault() is CommandLineItem))
            {
                return null;
            }

            // A null configured list counts as empty and falls through to the catalog's
            // standardized codes.
            var configured = (configuredReturnCodes ?? Enumerable.Empty<ReturnCodeEntry>()).ToList();
            if (configured.Count == 0)
            {
                // Without configured codes the catalog package's standardized codes are used.
                return catalogSdp.GetStandardizedReturnCodes().Select(rc => Copy(rc)).ToList();
            }

            // A missing code or a code listed twice yields null rather than a guess. For example,
            // entries 0, 3010 and 0 give three entries but two distinct codes.
            if (configured.Any(rc => !rc.Code.HasValue) || configured.Select(rc => rc.Code.Value).Distinct().Count() != configured.Count)
            {
                return null;
            }

            return configured.Select(rc => SoftwareDistributionPackageExtension.ToWsusReturnCode(rc.Code.Value, rc.Type)).ToList();
        }

        /// <summary>
        /// Describes, per code, where the currently published return codes diverge from the expected ones
        /// — empty when they already agree.
        /// </summary>
        public static IReadOnlyList<string> GetDifferences(IEnumerable<ReturnCode> published, IEnumerable<ReturnCode> expected)
        {
            var publishedByCode = GroupMeanings(published);
            var expectedByCode = GroupMeanings(expected);

            var diffs = new List<string>();
            // Codes from both sides are walked in ascending order so the list is stable. A code on
            // one side only is compared with an empty set, e.g. "3010: (none) ->
            // Succeeded+reboot".
            foreach (var code in publishedByCode.Keys.Union(expectedByCode.Keys).OrderBy(code => code))
            {
                publishedByCode.TryGetValue(code, out var published1);
                expectedByCode.TryGetValue(code, out var expected1);
                published1 = published1 ?? new SortedSet<string>();
                expected1 = expected1 ?? new SortedSet<string>();

                if (!published1.SetEquals(expected1))
                {
                    diffs.Add($"{code}: {Describe(published1)} -> {Describe(expected1)}");
                }
            }

            return diffs;
        }

        /// <summary>
        /// Corrects the return codes on a published package in place when they differ from the
        /// expected ones.
        /// </summary>
        public static WsusReturnCodeRemediationResult Remediate(SoftwareDistributionPackage catalogSdp, IEnumerable<ReturnCodeEntry> configuredReturnCodes, SoftwareDistributionPackage publishedSdp)
        {
            var commandLineItem = publishedSdp?.InstallableItems.FirstOrDefault() as CommandLineItem;
            if (commandLineItem == null)
            {
                return WsusReturnCodeRemediationResult.Skipped("the published update is not an EXE");
            }

            var expected = GetExpectedReturnCodes(catalogSdp, configuredReturnCodes);
            if (expected == null)
            {
                return WsusReturnCodeRemediationResult.Skipped("the catalog update is not an EXE or its configured return codes cannot be published");
            }

            // The differences are taken before the rewrite, so the result reports what was
            // changed.
            var before = GetDifferences(commandLineItem.ReturnCodes, expected);
            if (before.Count > 0)
            {
                // The whole list is replaced, not patched per code, so codes absent from the
                // expected list disappear. Only the package object passed in is modified.
                commandLineItem.ReturnCodes.Clear();

                foreach (var returnCode in expected)
                {
                    commandLineItem.ReturnCodes.Add(returnCode);
                }
            }

            return WsusReturnCodeRemediationResult.Compared(before);
        }

        /// <summary>
        /// The set of results published per code. A code may appear more than once, so meanings are
        /// collected, not overwritten.
        /// </summary>
        private static Dictionary<int, SortedSet<string>> GroupMeanings(IEnumerable<ReturnCode> returnCodes)
        {
            // Null input is treated as no codes. Grouping keeps every meaning of a repeated code,
            // so a duplicate with a different meaning shows up as a difference.
            return (returnCodes ?? Enumerable.Empty<ReturnCode>())
                .GroupBy(rc => rc.ReturnCodeValue)
                .ToDictionary(
                    group => group.Key,
                    group => new SortedSet<string>(group.Select(DescribeMeaning)));
        }

        private static string DescribeMeaning(ReturnCode returnCode)
        {
            // The reboot flag is part of the meaning, so codes differing only in reboot
            // requirement count as different.
            return returnCode.IsRebootRequired
                ? $"{returnCode.InstallationResult}+reboot"
                : returnCode.InstallationResult.ToString();
        }

        private static string Describe(SortedSet<string> meanings)
        {
            return meanings.Count == 0 ? "(none)" : string.Join("/", meanings);
        }

        private static ReturnCode Copy(ReturnCode returnCode)
        {
            // New instances, so the published package never holds objects taken from the catalog
            // package.
            return new ReturnCode
            {
                ReturnCodeValue = returnCode.ReturnCodeValue,
                InstallationResult = returnCode.InstallationResult,
                IsRebootRequired = returnCode.IsRebootRequired
            };
        }
    }
}
