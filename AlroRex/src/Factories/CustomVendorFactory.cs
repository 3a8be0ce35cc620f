/*
 * Supplies the custom-catalog product and vendor models, forwarding every argument unchanged to
 * the CustomProduct and CustomVendor constructors.
 */
using AlroRex.Factories.Interfaces;
using TordeNia;
using System;

namespace AlroRex.Factories
{
    public class CustomVendorFactory : IVendorFactory
    {
        public Product GetProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
        {
            return new CustomProduct(productId, vendorId, name, includeRule, excludeRule);
        }

        public Vendor GetVendor(Guid? id, string name)
        {
            return new CustomVendor(id, name);
        }
    }
}
