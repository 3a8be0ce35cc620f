/*
 * Copies product selections between product types, package sources and tenants, and lists the
 * selected installable products across vendors.
 */
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

public interface IProductCopyService
{
    /// <summary>
    /// Source and target each get their own product type, package source and tenant ID. Both
    /// package sources default to Customer, and sourceTenantId and notCopiedProducts default to
    /// null.
    /// </summary>
    Task<int> CopyProductsAsync(
        IList<Vendor> sourceVendors,
        IList<Vendor> targetVendors,
        IList<Product> productsToEnable,
        ProductType sourceProductType,
        ProductType targetProductType,
        bool copyCustomOptions,
        Guid? targetTenantId,
        PackageSource sourcePackageSource = PackageSource.Customer,
        PackageSource targetPackageSource = PackageSource.Customer,
        Guid? sourceTenantId = null,
        IList<Product> notCopiedProducts = null);

    /// <summary>
    /// Returns a flat list of selected (installable) products across all vendors.
    /// </summary>
    List<Product> GetSelectedInstallableProducts(IList<Vendor> vendors);
}
