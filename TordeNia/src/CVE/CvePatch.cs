using static PelbeFen.Enums;
using TordeNia.Dtos;
using System;

namespace TordeNia.CVE
{
    /// <summary>
    /// Cve patch contains 1 cve and a patch that fixes it
    /// </summary>
    public class CvePatch : evlaDex.Shared.Models.Model<CvePatch>
    {

        /// <summary>
        /// packageDto must not be null. ProductId and VendorId are not copied from it and stay
        /// Guid.Empty.
        /// </summary>
        public CvePatch(string cveId, PackageDto packageDto, CvePatchSource source)
        {
            CveID = cveId;
            Source = source;
            PackageId = packageDto.ID;
            Title = packageDto.Title;

            VendorName = packageDto.Vendor;
            ProductName = packageDto.Product;

            switch (source)
            {
                case CvePatchSource.Catalog:
                    Status = CvePatchStatus.Available;
                    break;
                case CvePatchSource.Wsus:
                    Status = CvePatchStatus.Published;
                    break;
                // None and any other source keep the Unavailable initial status.
                case CvePatchSource.None:
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// For a CVE with no known fix. PackageId stays Guid.Empty and the names and title stay
        /// "Unknown".
        /// </summary>
        public CvePatch(string cveId)
        {
            CveID = cveId;
            Source = CvePatchSource.None;
            Status = CvePatchStatus.Unavailable;
        }

        /// <summary>
        /// ID of the package on the catalog
        /// </summary>
        public Guid PackageId { get; set; }

        /// <summary>
        /// ID of the CVE on NVD
        /// </summary>
        public string CveID { get; } = string.Empty;

        /// <summary>
        /// Source of the CvePatch
        /// </summary>
        public CvePatchSource Source { get; }

        /// <summary>
        /// ID of the product associated with this CvePatch
        /// </summary>
        public Guid ProductId { get; set; }

        /// <summary>
        /// Vendor ID associated with this CvePatch
        /// </summary>
        public Guid VendorId { get; set; }

        /// <summary>
        /// Current status of this CvePatch
        /// </summary>
        public CvePatchStatus Status { get; } = CvePatchStatus.Unavailable;

        /// <summary>
        /// Name of the vendor associated with this CvePatch
        /// </summary>
        public string VendorName { get; set; } = "Unknown";

        /// <summary>
        /// Name for the product associated with this CvePatch
        /// </summary>
        public string ProductName { get; set; } = "Unknown";

        /// <summary>
        /// Title of the product associated with this CvePatch
        /// </summary>
        public string Title { get; set; } = "Unknown";
    }
}
