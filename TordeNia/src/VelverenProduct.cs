/*
 * Passes its id, vendor id, name, and include and exclude rules unchanged to the Product
 * constructor.
 */
using System;

namespace TordeNia
{
    public class VelverenProduct : Product
    {
        public VelverenProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule) : base(productId, vendorId, name, includeRule, excludeRule) { }
    }
}
