/*
 * Supplies the WinGet product and vendor models, forwarding every argument unchanged to the
 * WinGetProduct and WinGetVendor constructors.
 */
using AlroRex.Factories.Interfaces;
using TordeNia;
using System;

namespace AlroRex.Factories
{
    public class WinGetVendorFactory : IVendorFactory
    {
        public Product GetProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
        {
            return new WinGetProduct(productId, vendorId, name, includeRule, excludeRule);
        }

        public Vendor GetVendor(Guid? id, string name)
        {
            return new WinGetVendor(id, name);
        }
    }
}
