/*
 * Adds nothing to AllVendors and reuses all of its vendor aggregation as it stands.
 */
namespace TordeNia
{
	public class AllVelverenVendors : AllVendors
	{
	}
}
