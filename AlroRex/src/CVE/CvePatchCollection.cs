using System;
using System.Collections.ObjectModel;
using static PelbeFen.Enums;
using TordeNia.CVE;


namespace AlroRex.CVE
{
    public class CvePatchCollection : ObservableCollection<CvePatch>
    {
        // It is possible that we could return more than one of the same
        // subscription from our API because of the way our database was built.
        // We want to ensure we are only showing a single instance of each
        // subscription so we can properly count our data below.
        // So - count the distinct CveIds for Catalog and WSUS.
        // Only count the ones that are 'unknown' for that filter

        public int CatalogPatchCount
        {
            get 
            {
                var catalogPatches = new System.Collections.Generic.Dictionary<string, object>();
                foreach (var cvePatch in this.Items)
                {
                    // A CveID appearing in several rows is counted
                    // once.
                    if (cvePatch.Source == CvePatchSource.Catalog && !catalogPatches.ContainsKey(cvePatch.CveID))
                        catalogPatches.Add(cvePatch.CveID, null);
                }

                return catalogPatches.Count;
            }
        }

        /// <summary>
        /// Distinct CveIDs across every source and status. Example: rows A/Cloud, A/WSUS, B/WSUS
        /// give Catalog 1, WSUS 2, Total 2.
        /// </summary>
        public int TotalPatchCount
        {
            get
            {
                var totalPatches = new System.Collections.Generic.Dictionary<string, object>();
                foreach (var cvePatch in this.Items)
                {
                    if (!totalPatches.ContainsKey(cvePatch.CveID))
                        totalPatches.Add(cvePatch.CveID, null);
                }

                return totalPatches.Count;
            }
        }

        /// <summary>
        /// Counts a CveID if any of its rows has Unavailable status, even when another row for it does
        /// not.
        /// </summary>
        public int UnknownPatchCount
        {
            get
            {
                var unknownPatches = new System.Collections.Generic.Dictionary<string, object>();
                foreach (var cvePatch in this.Items)
                {
                    if (cvePatch.Status == CvePatchStatus.Unavailable &&
                        !unknownPatches.ContainsKey(cvePatch.CveID))
                        unknownPatches.Add(cvePatch.CveID, null);
                }

                return unknownPatches.Count;
            }
        }

        /// <summary>
        /// Same distinct counting as the catalog count, restricted to the WSUS source.
        /// </summary>
        public int WsusPatchCount
        {
            get
            {
                var wsusPatches = new System.Collections.Generic.Dictionary<string, object>();
                foreach (var cvePatch in this.Items)
                {
                    if (cvePatch.Source == CvePatchSource.Wsus && !wsusPatches.ContainsKey(cvePatch.CveID))
                        wsusPatches.Add(cvePatch.CveID, null);
                }
                return wsusPatches.Count;
            }
        }
        
        /// <summary>
        /// Matches on the pair; the same package under another source does not count.
        /// </summary>
        public bool Contains(Guid packageId, CvePatchSource source)
        {
            foreach (var item in Items) //Loop each items.
            {
                if (item.Source == source)
                    if (item.PackageId.Equals(packageId))
                        return true;
            }

            return false;
        }
    }
}
