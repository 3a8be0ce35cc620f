/*
 * Declares lookups that return a Product from optional ids, a name and include/exclude rules, and
 * a Vendor from an optional id and a name.
 */
using TordeNia;
using System;

namespace AlroRex.Factories.Interfaces
{
    public interface IVendorFactory
    {
        Product GetProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule);
        Vendor GetVendor(Guid? id, string name);
    }
}
