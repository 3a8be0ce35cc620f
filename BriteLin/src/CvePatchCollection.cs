using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BriteLin
{
    /// <summary>
    /// A collection of <see cref="CvePatch"/>
    /// </summary>
    public class CvePatchCollection : ObservableCollection<CvePatch>
    {
        /// <summary>
        ///     Determine if there is patch to import.
        /// </summary>
        public bool IsImportAvailable
        {
            // True only when at least one catalog patch is selected. A selected WSUS or unknown
            // patch never counts.
            get
            {
                foreach (CvePatch patch in Items)
                {
                    if (patch.Source == CvePatch.PatchSource.Catalog && patch.IsSelected)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        ///     Count the number of available patches.
        /// </summary>
        public int CatalogPatchCount
        {
            // Counts distinct CVE IDs, not patches: a CVE matched by three catalog packages counts
            // once. A CVE found in both WSUS and the catalog counts in both totals, so the source
            // counts need not add up to TotalPatchCount.
            get
            {
                Dictionary<string, object> cveIds = new Dictionary<string, object>();
                foreach (CvePatch item in Items)
                {
                    if (item.Source == CvePatch.PatchSource.Catalog && !cveIds.ContainsKey(item.CveID))
                    {
                        cveIds.Add(item.CveID, null);
                    }
                }
                return cveIds.Count;
            }
        }

        /// <summary>
        ///     Count the number of unique CVE IDs.
        /// </summary>
        public int TotalPatchCount
        {
            get
            {
                Dictionary<string, object> cveIds = new Dictionary<string, object>();
                foreach (CvePatch item in Items)
                {
                    if (!cveIds.ContainsKey(item.CveID))
                    {
                        cveIds.Add(item.CveID, null);
                    }
                }
                return cveIds.Count;
            }
        }

        /// <summary>
        ///     Count the number of unknow patches.
        /// </summary>
        public int UnknownPatchCount
        {
            get
            {
                Dictionary<string, object> cveIds = new Dictionary<string, object>();
                foreach (CvePatch item in Items)
                {
                    // Unavailable is only set for patches from the unknown-patch constructor, so
                    // this counts CVEs matched nowhere.
                    if (item.Status == CvePatch.PatchStatus.Unavailable && !cveIds.ContainsKey(item.CveID))
                    {
                        cveIds.Add(item.CveID, null);
                    }
                }
                return cveIds.Count;
            }
        }

        /// <summary>
        ///     Count the number of patches, where their cve id was found in wsus.
        /// </summary>
        public int WsusPatchCount
        {
            get
            {
                Dictionary<string, object> cveIds = new Dictionary<string, object>();
                foreach (CvePatch item in Items)
                {
                    if (item.Source == CvePatch.PatchSource.Wsus && !cveIds.ContainsKey(item.CveID))
                    {
                        cveIds.Add(item.CveID, null);
                    }
                }
                return cveIds.Count;
            }
        }

        /// <summary>
        /// Check if the collection contains the specified package.
        /// </summary>
        /// <param name="packageId"></param>
        /// <param name="source"></param>
        /// <returns></returns>
        public bool Contains(Guid packageId, CvePatch.PatchSource source)
        {
            // Linear scan. Only items of the given source are compared, which keeps unknown
            // patches, whose SDP is null, away from the PackageId access. Passing None would reach
            // that null.
            foreach (CvePatch item in Items)
            {
                if(item.Source == source)
                {
                    if (item.SDP.PackageId.Equals(packageId))
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        ///     Select all patches source from a specific source with a specific status.
        /// </summary>
        public void SelectAll(CvePatch.PatchSource source, CvePatch.PatchStatus status)
        {
            ChangeSelectionState(source, status, true);
        }

        /// <summary>
        ///     Unselect all patches source from a specific source with a specific status.
        /// </summary>
        public void UnselectAll(CvePatch.PatchSource source, CvePatch.PatchStatus status)
        {
            ChangeSelectionState(source, status, false);
        }

        /// <summary>
        ///     Change the state of the <see cref="CvePatch.IsSelected"/> property.
        /// </summary>
        /// <param name="source"></param>
        /// <param name="status"></param>
        /// <param name="isSelected"></param>
        private void ChangeSelectionState(CvePatch.PatchSource source, CvePatch.PatchStatus status, bool isSelected)
        {
            // Each item raises its own IsSelected change, so the bound check boxes follow. Items
            // already in the target state raise nothing.
            foreach (CvePatch item in Items)
            {
                if (item.Source == source && item.Status == status)
                {
                    item.IsSelected = isSelected;
                }
            }
        }
    }
}
