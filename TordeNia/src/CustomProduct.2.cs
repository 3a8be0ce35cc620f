/*
 * A Product subtype that adds nothing and passes all five constructor arguments unchanged to
 * Product.
 */
using System;

namespace TordeNia
{
	public class CustomProduct : Product
	{
		public CustomProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
			: base(productId, vendorId, name, includeRule, excludeRule)
		{
		}
	}
}
