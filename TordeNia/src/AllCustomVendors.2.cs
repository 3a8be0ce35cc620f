/*
 * An AllVendors subtype with no members of its own; it inherits all of the aggregation unchanged.
 */
namespace TordeNia
{
	public class AllCustomVendors : AllVendors
	{
	}
}
