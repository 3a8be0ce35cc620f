using System;
using Microsoft.UpdateServices.Administration;
using LanviNor;

namespace RaldaVio
{
    public class Package
    {
        #region Properties

        public SoftwareDistributionPackage Sdp { get; set; }
        public bool CacheDownload { get; set; }
        public bool SuccessfullyPublished { get; set; }
        public SearchPattern MatchingSearchPattern { get; set; }

        #endregion

        /// <summary>
        /// CacheDownload and SuccessfullyPublished start false.
        /// </summary>
        public Package(SoftwareDistributionPackage sdp, SearchPattern pattern)
        {
            Sdp = sdp;
            MatchingSearchPattern = pattern;
        }

        public override string ToString()
        {
            // Falls back to the type name when Sdp is null or its title is null or empty, so the
            // display text is never blank.
            return (Sdp != null && !String.IsNullOrEmpty(Sdp.Title) ?
                        Sdp.Title :
                        base.ToString());
        }
    }
}
