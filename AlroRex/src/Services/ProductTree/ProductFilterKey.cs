/*
 * Value key for caching filter indexes by product type and an optional environment. Equality and
 * hashing both ignore the case of the environment, and a null environment is stored as empty. So a
 * key built with no environment equals one built with an explicit empty string.
 */
using System;
using static PelbeFen.Enums;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// Strongly-typed cache key for ProductFilterIndex. Eliminates delimiter parsing vulnerabilities
    /// that occurred with string-based keys. Immutable and human-readable in debugger.
    /// </summary>
    public class ProductFilterKey : IEquatable<ProductFilterKey>
    {
        public ProductType ProductType { get; }
        public string EnvironmentId { get; }

        public ProductFilterKey(ProductType productType, string environmentId = null)
        {
            ProductType = productType;
            // Null becomes empty, so equality, hashing and ToString never see a null environment.
            EnvironmentId = environmentId ?? string.Empty;
        }

        public override bool Equals(object obj) => Equals(obj as ProductFilterKey);

        public bool Equals(ProductFilterKey other)
        {
            if (other == null)
                return false;
            // "Env1" and "env1" are equal here, so one index is shared between them.
            return ProductType == other.ProductType &&
                   string.Equals(EnvironmentId, other.EnvironmentId, StringComparison.OrdinalIgnoreCase);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int hash = 17;
                hash = hash * 23 + ProductType.GetHashCode();
                // Lowercasing before hashing keeps the hash in line with the case-insensitive
                // equality, so keys differing only in case hash alike.
                hash = hash * 23 + (EnvironmentId ?? string.Empty).ToLowerInvariant().GetHashCode();
                return hash;
            }
        }

        public override string ToString() =>
            string.IsNullOrEmpty(EnvironmentId) ? $"{ProductType}" : $"{ProductType}:{EnvironmentId}";
    }
}
