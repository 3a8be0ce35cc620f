/*
 * Holds one selective-sync entry as a product name, product type and tenant name, and gives it
 * value equality in which both names ignore case.
 */
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using System;

namespace TordeNia
{
    public class SelectiveSyncDisplay : Model<SelectiveSyncDisplay>, IEquatable<SelectiveSyncDisplay>
    {
        public SelectiveSyncDisplay(string productName, ProductType productType, string tenantName)
        {
            ProductName = productName;
            ProductType = productType;
            // Only IntuneApp and IntuneUpdate entries keep the given tenant name; every other product
            // type uses its own enum name as tenant, and the tenantName argument is dropped.
            if (productType == ProductType.IntuneApp || productType == ProductType.IntuneUpdate)
            {
                TenantName = tenantName;
            }
            else
            {
                TenantName = productType.ToString();
            }
        }

        public string ProductName { get; set; }
        public ProductType ProductType { get; set; }
        public string TenantName { get; set; }

        public bool Equals(SelectiveSyncDisplay other)
        {
            if (other == null) { return false; }
            // Names compare ordinally ignoring case, so "Office" and "OFFICE" with the same type
            // and tenant are equal; two null names also count as equal.
            return String.Equals(ProductName, other.ProductName, StringComparison.OrdinalIgnoreCase) && ProductType == other.ProductType && String.Equals(TenantName, other.TenantName, StringComparison.OrdinalIgnoreCase);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as SelectiveSyncDisplay);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Folds the three fields into one hash by repeated multiply-and-add; unchecked
                // lets the arithmetic wrap on overflow instead of throwing.
                int hash = 17;
                // Lower-casing before hashing keeps the hash in line with the case-insensitive
                // Equals, so "Office" and "OFFICE" hash alike; a null name adds 0.
                hash = hash * 23 + (ProductName?.ToLowerInvariant().GetHashCode() ?? 0);
                hash = hash * 23 + ProductType.GetHashCode();
                hash = hash * 23 + (TenantName?.ToLowerInvariant().GetHashCode() ?? 0);
                return hash;
            }
        }
    }
}
