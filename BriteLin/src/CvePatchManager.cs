using Microsoft.UpdateServices.Administration;
using AlroRex.Services.Interfaces;
using CylaTra;
using VellaRix;
using TordeNia;
using TordeNia.Wsus;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace BriteLin
{
    /// <summary>
    /// - Import a CSV file of CVE IDs and parse it
    /// - Check all available WSUS updates and extract CVIDs
    /// </summary>
    public class CvePatchManager
    {
        private readonly IWsusService _wsusService;

        /// <summary>
        /// Gets the CVE ID list.
        /// </summary>
        public HashSet<string> CveIdList { get; } = new HashSet<string>();

        /// <summary>
        /// Gets the WSUS update list.
        /// </summary>
        private List<SoftwareDistributionPackage> WsusUpdates { get; }
            = new List<SoftwareDistributionPackage>();

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CvePatchManager(IWsusService wsusService)
        {
            _wsusService = wsusService;
        }

        /// <summary>
        /// Rebuilds WsusUpdates from the server. Each update's metadata goes to a temporary file,
        /// and the package is built from it while that file still exists.
        /// </summary>
        private void GetAllUpdates()
        {
            Logger.Write("Getting all locally published updates from WSUS…", Logger.Severity.Information);

            WsusUpdates.Clear();

            List<WsusUpdateDto> allLocallyPublishedUpdates = new List<WsusUpdateDto>();
            // If the server call fails, it is logged and the list stays empty. Every CVE is then
            // looked up only in the catalog.
            try
            {
                allLocallyPublishedUpdates = _wsusService.GetAllLocallyPublishedUpdates("RallaTix").GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting all locally published updates", ex);
            }

            foreach (WsusUpdateDto update in allLocallyPublishedUpdates)
            {
                // An update whose metadata cannot be read or loaded is skipped without
                // logging. The count logged below covers only the packages that loaded.
                try
                {
                    WsusUpdates.Add(_wsusService.GetSdpFromUpdate(update.ID, update.RevisionNumber).GetAwaiter().GetResult());
                }
                catch
                {
                }
            }
            Logger.Write($"{WsusUpdates.Count} updates found.", Logger.Severity.Information);
        }

        /// <summary>
        ///     Merge WSUS updates with the CSV, creating all the valid <see cref="CvePatch"/>.
        /// </summary>
        /// <param name="csvFilePath"></param>
        /// <param name="sdpList"></param>
        /// <param name="supportedVendors"></param>
        /// <returns></returns>
        public CvePatchCollection GetPatches(string csvFilePath, List<SoftwareDistributionPackage> sdpList,
            List<Vendor> supportedVendors)
        {
            // Order matters: ParseCsvFile and GetAllUpdates refill CveIdList and WsusUpdates,
            // which the loops below read. One CVE can yield several patches, one per matching
            // package. A CVE matched nowhere gets a single Unavailable patch.
            CvePatchCollection cvePatches = new CvePatchCollection();
            // 1. Load the CSV file 
            ParseCsvFile(csvFilePath);

            // 2. Get all locally published updates from the assigned WSUS server
            GetAllUpdates();

            bool foundInWsus;
            bool foundInCatalog;
            // we iterate through our CVE ID List
            foreach (string cveId in CveIdList)
            {
                foundInWsus = false;
                foundInCatalog = false;

                // we search all updates inside the WSUS server.
                foreach (SoftwareDistributionPackage sdp in WsusUpdates)
                {
                    // A package whose CVE list cannot be read, or whose patch cannot be built, is
                    // skipped for this CVE.
                    try
                    {
                        foreach (string id in sdp.CommonVulnerabilitiesIds)
                        {
                            // Case-insensitive comparison against the trimmed package ID. The
                            // break adds at most one patch per package, even if the package lists
                            // the same CVE twice.
                            if (string.Compare(id.Trim(), cveId, true) == 0)
                            {
                                cvePatches.Add(new CvePatch(cveId, sdp, CvePatch.PatchSource.Wsus));
                                foundInWsus = true;
                                break;
                            }
                        }
                    }
                    catch 
                    { 
                    }
                }
                // look in the catalog for packages that are not already published in WSUS.
                foreach (SoftwareDistributionPackage sdp in sdpList)
                {
                    try
                    {
                        // A package already added from WSUS, for this or an earlier CVE, is not
                        // added again from the catalog. It therefore shows as Published, not also
                        // as Available.
                        if (!cvePatches.Contains(sdp.PackageId, CvePatch.PatchSource.Wsus))
                        {
                            foreach (string id in sdp.CommonVulnerabilitiesIds)
                            {
                                if (string.Compare(id.Trim(), cveId, true) == 0)
                                {
                                    cvePatches.Add(new CvePatch(cveId, sdp, CvePatch.PatchSource.Catalog));
                                    foundInCatalog = true;
                                    break;
                                }
                            }
                        }
                    }
                    catch 
                    {
                    }
                }
                if (!foundInWsus && !foundInCatalog)
                {
                    // create a patch with the Unknown value.
                    cvePatches.Add(new CvePatch(cveId));
                }
            }

            // resolve the Vendor and Product name for each patches.
            ResolveVendorAndProduct(supportedVendors, cvePatches);

            return cvePatches;
        }

        /// <summary>
        ///     Parse the CSV file to extract the CVE IDs.
        /// </summary>
        /// <param name="csvFilePath"></param>
        private void ParseCsvFile(string csvFilePath)
        {
            Logger.Write("Extracting CVE IDs from " + csvFilePath, Logger.Severity.Information);
            int lineCount = 0;
            CveIdList.Clear();
            using (StreamReader stream = new StreamReader(csvFilePath))
            {
                // Finds CVE IDs anywhere in a line, so "cve-2020-1234;x" yields CVE-2020-1234. The
                // last part needs at least four digits. IDs are upper-cased, so the set holds one
                // entry per ID whatever the case in the file.
                Regex regex = new Regex(@"CVE-\d{4}-\d{4,}", RegexOptions.IgnoreCase);

                while (!stream.EndOfStream)
                {
                    string line = stream.ReadLine();
                    MatchCollection collection = regex.Matches(line);
                    lineCount++;
                    foreach (Match match in collection)
                    {
                        if (!CveIdList.Contains(match.Value.ToUpper()))
                        {
                            CveIdList.Add(match.Value.ToUpper());
                        }
                    }
                }
            }
            Logger.Write($"Found {CveIdList.Count} unique CVE IDs in {lineCount} lines.", Logger.Severity.Information);
        }

        /// <summary>
        /// For each patch, the first vendor and then the first product, in list order, whose rules
        /// match the title set the names and IDs. Unmatched patches keep the names from their
        /// package. Unknown patches (Source None) are left untouched.
        /// </summary>
        private void ResolveVendorAndProduct(List<Vendor> supportedVendors, CvePatchCollection cvePatches)
        {
            foreach (CvePatch cvePatch in cvePatches)
            {
                if (cvePatch.Source != CvePatch.PatchSource.None)
                {
                    // delete the prefix for better file name.
                    if (cvePatch.Title.StartsWith("BaseInstallOnlyNotForUpdating_"))
                    {
                        cvePatch.Title = cvePatch.Title.Substring("BaseInstallOnlyNotForUpdating_".Length);
                    }
                    bool found = false;
                    foreach (Vendor vendor in supportedVendors)
                    {
                        foreach (Product product in vendor.Products)
                        {
                            if (SearchPattern.IsMatch(cvePatch.Title, product.IncludeRule, product.ExcludeRule))
                            {
                                cvePatch.VendorName = vendor.Name;
                                cvePatch.VendorId = vendor.VendorId.Value;
                                cvePatch.ProductName = product.Name;
                                cvePatch.ProductId = product.ProductId.Value;
                                found = true;
                                break;
                            }
                        }
                        // Stop at the first vendor with a matching product, so later vendors
                        // cannot overwrite it.
                        if (found)
                        {
                            break;
                        }
                    }
                }
            }
        }
    }
}
