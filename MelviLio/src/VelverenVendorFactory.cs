using System;
using TordeNia;

namespace MelviLio
{
    /// <summary>
    /// Factory that builds every vendor and product as the Velveren variant, with arguments passed
    /// through unchanged.
    /// </summary>
    public class VelverenVendorFactory : IVendorFactory
    {
        public Product GetProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
        {
            return new VelverenProduct(productId, vendorId, name, includeRule, excludeRule);
        }

        public Vendor GetVendor(Guid? id, string name)
        {
            return new VelverenVendor(id, name);
        }
    }
}
