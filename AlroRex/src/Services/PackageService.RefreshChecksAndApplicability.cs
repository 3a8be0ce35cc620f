/*
 * Decides whether the saved search-pattern settings differ from the current ones, logs which
 * products were enabled or disabled when they do, and copies a package's applicability rules into
 * a DTO. ListNeedsRefresh filters both snapshots, compares their sizes and then their ProductId
 * sets. Only when it finds a change does it call LogListDifferences, passing the already-filtered
 * lists so every ProductId read there is non-null. ConvertApplicabilityRules is static and
 * independent of the rest, returning whatever rule text it managed to read.
 */
using Microsoft.UpdateServices.Administration;
using AlroRex.Services.Interfaces;
using TorriLor;
using TordeNia;
using TordeNia.Dtos;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.Services
{
    public partial class PackageService : BaseBackgroundService, IPackageService
    {
        #region Application Switch Filters

        /// <summary>
        /// Strictly compares preset search patterns (ProductId-based packages) between two snapshots.
        /// A different number of patterns triggers a refresh.
        /// Also detects product swaps (same count, different ProductId set) which indicate settings were changed.
        /// </summary>
        private bool ListNeedsRefresh(string context, IEnumerable<SearchPattern> lastProcessedPatterns, IEnumerable<SearchPattern> currentPatterns)
        {
            // Patterns flagged ExcludedFromAutoEnroll are left out on both sides. Null entries
            // and null ProductIds are dropped on both sides.
            var lastList = lastProcessedPatterns.Where(sp => !(sp?.ExcludedFromAutoEnroll ?? false) && sp?.ProductId != null).ToList();
            var currentList = currentPatterns.Where(sp => !(sp?.ExcludedFromAutoEnroll ?? false) && sp?.ProductId != null).ToList();

            if (lastList.Count != currentList.Count)
            {
                _baseBackgroundServiceLogger.LogInformation($"{context} settings changed: {lastList.Count} last-processed vs {currentList.Count} current");
                LogListDifferences(context, lastList, currentList);
                return true;
            }

            // When both filtered lists are empty nothing has changed, so the set comparison is
            // skipped and false is returned. Sets ignore multiplicity, so equal counts with the
            // same distinct ids, such as {A, A, B} against {A, B, B}, count as unchanged.
            if (lastList.Count > 0)
            {
                // ProductId.Value cannot throw here because the filters above dropped null
                // ProductIds. Example: last {A, B} and current {A, C} have equal counts but
                // different sets, so a swap is reported and true returned.
                var lastIds = new HashSet<Guid>(lastList.Select(sp => sp.ProductId.Value));
                var currentIds = new HashSet<Guid>(currentList.Select(sp => sp.ProductId.Value));
                if (!lastIds.SetEquals(currentIds))
                {
                    _baseBackgroundServiceLogger.LogInformation(context + " product swap detected (same count, different products)");
                    LogListDifferences(context, lastList, currentList);
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Logs which products were enabled or disabled between the last-processed and the current list.
        /// </summary>
        private void LogListDifferences(string context, List<SearchPattern> lastProcessedList, List<SearchPattern> currentList)
        {
            try
            {
                // ToDictionary throws if one list holds the same ProductId twice; the catch below
                // turns any such failure into a debug message, so logging never changes the
                // refresh decision already made by the caller.
                var lastById = lastProcessedList.ToDictionary(sp => sp.ProductId.Value, sp => sp);
                var currentById = currentList.ToDictionary(sp => sp.ProductId.Value, sp => sp);
                var lastIds = new HashSet<Guid>(lastById.Keys);
                var currentIds = new HashSet<Guid>(currentById.Keys);
                // Example: last {A, B} and current {B, C} give added {C} and removed {A}; each id
                // is then looked up in the dictionary of the side it came from, so the lookup
                // always finds it.
                var addedIds = currentIds.Except(lastIds).ToList();
                var removedIds = lastIds.Except(currentIds).ToList();

                if (addedIds.Count > 0)
                {
                    _baseBackgroundServiceLogger.LogDebug($"{context} — {addedIds.Count} product(s) newly enabled since last processing:");
                    foreach (var productId in addedIds)
                    {
                        var pattern = currentById[productId];
                        _baseBackgroundServiceLogger.LogDebug($"    + {pattern.Vendor} / {pattern.Product}  (ProductId={productId})");
                    }
                }

                if (removedIds.Count > 0)
                {
                    _baseBackgroundServiceLogger.LogDebug($"{context} — {removedIds.Count} product(s) disabled since last processing:");
                    foreach (var productId in removedIds)
                    {
                        var pattern = lastById[productId];
                        _baseBackgroundServiceLogger.LogDebug($"    - {pattern.Vendor} / {pattern.Product}  (ProductId={productId})");
                    }
                }
            }
            catch (Exception ex)
            {
                _baseBackgroundServiceLogger.LogDebug(context + " — error logging differences: " + ex.Message);
            }
        }

        #endregion

        /// <summary>
        /// Converts a SoftwareDistributionPackage to a PackageApplicabilityDto.
        /// </summary>
        public static PackageApplicabilityDto ConvertApplicabilityRules(SoftwareDistributionPackage sdp)
        {
            // The DTO is created before the try so a failure part-way still returns the fields set
            // before it, with the remaining properties left at their defaults.
            PackageApplicabilityDto dto = new PackageApplicabilityDto();
            try
            {
                dto.RawIsInstalledRule = sdp.GetRawIsInstalledRule();
                dto.RawIsInstallableRule = sdp.GetRawIsInstallableRule();
                dto.IsInstalledRule = sdp.GetFormattedIsInstalledRule();
                dto.IsInstallableRule = sdp.GetFormattedIsInstallableRule();
            }
            catch
            {
                // Best-effort — do not crash on rule extraction failure
            }
            // Always returns a DTO, even when sdp is null or every rule getter throws.
            return dto;
        }
    }
}
