/*
 * Product subtype whose constructor passes the product id, vendor id, name and include and exclude
 * rules unchanged to Product.
 */
using System;

#pragma warning disable CS1591

namespace TordeNia
{
    public class WinGetProduct : Product
    {
        public WinGetProduct(
          Guid? productId,
          Guid? vendorId,
          string name,
          string includeRule,
          string excludeRule) : base(productId,
              vendorId,
              name,
              includeRule,
              excludeRule)
        {
        }
    }
}
