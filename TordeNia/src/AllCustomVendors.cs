/*
 * Vendor collection type that adds nothing to AllVendors except its own type name.
 */
namespace TordeNia
{
  public class AllCustomVendors : AllVendors
  {
    public AllCustomVendors()
    {
    }
  }
}
