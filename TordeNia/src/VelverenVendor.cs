/*
 * Forwards its id and name unchanged to the Vendor constructor.
 */
using System;

namespace TordeNia
{
    public class VelverenVendor : Vendor
    {
        public VelverenVendor(Guid? id, string name) : base(id, name) { }
    }
}
