/*
 * Vendor collection type that adds nothing to AllVendors except its own type name.
 */
namespace TordeNia
{
  public class AllVelverenVendors : AllVendors
  {
    public AllVelverenVendors()
    {
    }
  }
}
