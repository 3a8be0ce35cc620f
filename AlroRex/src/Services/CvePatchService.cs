/*
 * Builds a patch collection for the CVE IDs found in a text or CSV file. Each CVE ID is matched
 * against locally published WSUS updates and then against a supplied package list, and CVE IDs
 * with no match get a placeholder entry. GetPatches drives the flow: it fills CveIdList from the
 * file, refills WsusUpdates from the WSUS service, does the matching, and then fills in missing
 * vendor and product names by matching patch titles against the supported vendors. Both lists are
 * instance state that each call clears and refills, so overlapping GetPatches calls on one
 * instance would share them.
 */
#nullable disable
using System.Collections.Generic;
using AlroRex.Services.Interfaces;
using AlroRex.CVE;
using System;
using System.Collections.Immutable;
using System.IO;
using System.Linq;
using velveren.Logger;

using velveren.Logger.Extensions;
using System.Text.RegularExpressions;
using AlroRex.Factories;
using TordeNia.Wsus;
using TordeNia.Dtos;
using System.Threading.Tasks;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.CVE;

namespace AlroRex.Services
{
    public class CvePatchService : ICvePatchService
    {
        private readonly IWsusService _wsusService;


        private readonly VelverenLogger _logger;
        /// <summary>
        /// Holds upper-cased IDs, so the set keeps each CVE once whatever its case in the file.
        /// </summary>
        private HashSet<string> CveIdList { get; } = new();

        private List<WsusUpdateDto> WsusUpdates { get; } = new();


        public CvePatchService(IWsusService wsusService, ILoggerFactory loggerFactory)
        {
            _wsusService = wsusService;
            
            _logger = loggerFactory.CreateInstance(nameof(CvePatchService));
        }


        private async Task GetAllUpdates()
        {
            _logger.LogInformation("Getting all locally published updates from WSUS…");
            
            // Clearing before the fetch means a failed fetch leaves an empty list, not the results
            // of an earlier call.
            WsusUpdates.Clear();

            
            var updates = new List<WsusUpdateDto>();

            try
            {
                updates = await _wsusService.GetAllLocallyPublishedUpdates("RallaTix").ConfigureAwait(false); // we want all updates not just target group updates
                WsusUpdates.AddRange(updates);
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so GetPatches goes on with no WSUS matches
                // and each CVE can match only packages or fall to a placeholder.
                _logger.LogException("while getting all locally published updates", ex);
            }

            _logger.LogInformation($"{WsusUpdates.Count} updates found.");
        }


        public async Task<CvePatchCollection> GetPatches(string csvFilePath, ImmutableList<PackageDto> sdpList, List<Vendor> supportedVendors)
        {
            var patches = new CvePatchCollection();

            ParseCsvFile(csvFilePath);

            await GetAllUpdates().ConfigureAwait(false);

            foreach (var cveId in CveIdList)
            {
                bool updateFound = false, sdpFound = false;

                foreach (var u in WsusUpdates)
                {
                    // An update whose CveIds throws while being enumerated, for example because it
                    // is null, is skipped without logging.
                    try
                    {
                        foreach (var id in u.CveIds)
                        {
                            // The update's IDs are trimmed and compared ignoring case with the
                            // upper-cased CVE ID. The break ends the search within this update
                            // only, so one CVE can yield a patch for each of several updates.
                            if (string.Compare(id.Trim(), cveId, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                patches.Add(new CvePatch(cveId, u, CvePatchSource.Wsus));
                                updateFound = true;
                                break;
                            }
                        }
                    }
                    catch
                    {
                        // ignore
                    }
                }

                foreach (var sdp in sdpList)
                {
                    try
                    {
                        // A package the collection already reports under the WSUS source with this
                        // ID is skipped before its CVE IDs are checked.
                        if (patches.Contains(sdp.ID, CvePatchSource.Wsus))
                        {
                            continue;
                        }

                        foreach (var id in sdp.CveIds)
                        {
                            if (String.Compare(id.Trim(), cveId, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                var sdpPatch = new CvePatch(cveId, sdp, CvePatchSource.Catalog);
                                sdpPatch.VendorName = sdp.Vendor;
                                // A null VendorId becomes Guid.Empty. Otherwise the value's string
                                // form is parsed, and if that text is not a GUID the throw lands
                                // in the catch, dropping this package for this CVE.
                                sdpPatch.VendorId = Guid.Parse(sdp.VendorId?.ToString() ?? Guid.Empty.ToString());
                                sdpPatch.ProductName = sdp.Product;
                                patches.Add(sdpPatch);
                                sdpFound = true;
                                break;
                            }
                        }
                    }
                    catch
                    {
                        // ignore
                    }
                }

                // The placeholder carries only the CVE ID, so unmatched CVEs still appear in the
                // result.
                if (!(updateFound || sdpFound))
                {
                    patches.Add(new CvePatch(cveId));
                }
            }


            ResolveVendorAndProduct(supportedVendors, patches);

            return patches;
        }

        private void ParseCsvFile(string csvFilePath)
        {
            _logger.LogInformation("Extracting CVE IDs from " + csvFilePath);
            int lines = 0;
            this.CveIdList.Clear();
            
            // Matches "CVE-", a four-digit year and four or more digits, such as "cve-2020-12345",
            // ignoring case.
            var cveRe = new Regex(@"CVE-\d{4}-\d{4,}", RegexOptions.IgnoreCase);
            using (var sr = new StreamReader(csvFilePath))
            {
                while (!sr.EndOfStream)
                {
                    // Each whole line is scanned with no column parsing, so an ID anywhere in a
                    // line counts and every match on a line is taken.
                    var matches = cveRe.Matches(sr.ReadLine());
                    lines++;
                    foreach (Match m in matches)
                    {
                        if (!CveIdList.Contains(m.Value.ToUpper()))
                        {
                            this.CveIdList.Add(m.Value.ToUpper());
                        }
                    }
                }
            }

            _logger.LogInformation($"Found {CveIdList.Count} unique CVE IDs in {lines} lines.");
        }

        private void ResolveVendorAndProduct(List<Vendor> supportedVendors, CvePatchCollection cvePatches)
        {
            foreach (var p in cvePatches)
            {
                // Placeholder entries are left as they are.
                if (p.Source == CvePatchSource.None)
                {
                    continue;
                }

                // Stripping the prefix means both the title matching below and the returned title
                // use the plain name.
                if (p.Title.StartsWith("BaseInstallOnlyNotForUpdating_"))
                {
                    p.Title = p.Title.Substring("BaseInstallOnlyNotForUpdating_".Length);
                }

                // Vendor and product are filled only when either is missing. The first product, in
                // vendor and product list order, whose Matches accepts the title wins, and both
                // loops then stop.
                if (String.IsNullOrEmpty(p.VendorName) || String.IsNullOrEmpty(p.ProductName))
                {
                    bool foundProduct = false;

                    foreach (var v in supportedVendors)
                    {
                        foreach (var prod in v.Products)
                        {
                            if (prod.Matches(p.Title))
                            {
                                p.VendorName = v.Name;
                                p.VendorId = v.VendorId.Value;
                                p.ProductName = prod.Name;
                                p.ProductId = (Guid)prod.ProductId;
                                foundProduct = true;
                                break;
                            }
                        }

                        if (foundProduct)
                        {
                            break;
                        }
                    }
                }
            }
        }
    }
}
