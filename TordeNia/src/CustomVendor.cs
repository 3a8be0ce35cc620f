/*
 * Vendor subtype that passes its id and name to Vendor.
 */
using System;

#pragma warning disable CS1591

namespace TordeNia
{
  public class CustomVendor : Vendor
  {
    public CustomVendor(Guid? id, string name)
      : base(id, name)
    {
    }
  }
}
