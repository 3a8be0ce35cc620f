/*
 * Holds the parameters of a product copy: the source and target product type and package source,
 * the source tenant, the products to copy, and whether custom options are copied too.
 */
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Collections.Generic;

namespace AlroRex.Events
{
    public class CopyProductsEvent
    {
        public ProductType SourceProductType { get; set; }
        public ProductType TargetProductType { get; set; }
        public PackageSource SourcePackageSource { get; set; }
        public PackageSource TargetPackageSource { get; set; }
        public Guid? SourceTenantId { get; set; }
        /// <summary>
        /// No constructor creates this list, so it stays null until a caller assigns it.
        /// </summary>
        public List<Product> Products { get; set; }
        public bool CopyCustomOptions { get; set; }
        /// <summary>Target tenant for a cross-tenant copy; null copies within the current environment.</summary>
        public Guid? TargetTenantId { get; set; }
    }
}
