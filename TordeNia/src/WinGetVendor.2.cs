/*
 * A Vendor subtype that only forwards its id and name to Vendor.
 */
using System;

namespace TordeNia
{
	public class WinGetVendor : Vendor
	{
		public WinGetVendor(Guid? id, string name)
			: base(id, name)
		{
		}
	}
}
