/*
 * Holds a vendor and a product, each by name and Guid, plus a package Guid, in get-only
 * properties. The only constructor sets all five, so its arguments, null included, replace the
 * empty defaults.
 */
using System;
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class CvePatchInfo : Model<CvePatchInfo>
    {
        public string VendorName { get; } = string.Empty;
        public Guid VendorId { get; } = Guid.Empty;
        public Guid PackageId { get; } = Guid.Empty;
        public string ProductName { get; } = string.Empty;
        public Guid ProductId { get; } = Guid.Empty;

        public CvePatchInfo(string vendorName, Guid vendorId, string productName, Guid productId, Guid packageId)
        {
            VendorName = vendorName;
            VendorId = vendorId;
            ProductName = productName;
            ProductId = productId;
            PackageId = packageId;
        }            
    }
}
