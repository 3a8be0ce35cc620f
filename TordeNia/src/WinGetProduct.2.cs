/*
 * A Product subtype that adds nothing and passes all constructor arguments through to Product.
 */
using System;

namespace TordeNia
{
	public class WinGetProduct : Product
	{
		public WinGetProduct(Guid? productId, Guid? vendorId, string name, string includeRule, string excludeRule)
			: base(productId, vendorId, name, includeRule, excludeRule)
		{
		}
	}
}
