/*
 * Product subtype that passes its ids, name and include and exclude rules unchanged to Product's
 * constructor.
 */
using System;

#pragma warning disable CS1591

namespace TordeNia
{
  public class CustomProduct : Product
  {
    public CustomProduct(
      Guid? productId,
      Guid? vendorId,
      string name,
      string includeRule,
      string excludeRule)
      : base(productId, vendorId, name, includeRule, excludeRule)
    {
    }
  }
}
