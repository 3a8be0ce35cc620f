/*
 * Shared identity of every product flag: the object, package source, product type, tenant and
 * configuration it targets, plus a selection state.
 */
using System;
using static PelbeFen.Enums;
using TordeNia.Interfaces;

namespace TordeNia
{
    public abstract class ProductFlagBase : IProductFlag
    {
        public Guid? ObjectId { get; set; }
        public PackageSource PackageSource { get; set; }
        public ProductType ProductType { get; set; }
        public Guid? TenantId { get; set; }
        public Guid? ConfigId { get; set; }
        public bool IsSelected { get; set; }
    }
}
