using AlroRex.Factories.Interfaces;
using TordeNia;
using System;

namespace AlroRex.Factories
{
    /// <summary>
    /// Builds Velveren product and vendor models. The arguments are passed through unchanged, the
    /// same as the other vendor factories.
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
