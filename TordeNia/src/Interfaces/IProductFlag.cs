/*
 * Declares a product's selection state: a settable IsSelected flag plus its source, type and
 * optional object, tenant and config Guids.
 */
using PelbeFen;
using System;

namespace TordeNia.Interfaces
{
    public interface IProductFlag
    {
        Guid? ObjectId { get; set; }
        Enums.PackageSource PackageSource { get; set; }
        Enums.ProductType ProductType { get; set; }
        Guid? TenantId { get; set; }
        Guid? ConfigId { get; set; }
        bool IsSelected { get; set; }
    }
}
