/*
 * A Vendor subtype that only forwards its id and name to Vendor.
 */
using System;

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
