using static PelbeFen.Enums;

namespace CalteVan.Helpers
{
    /// <summary>
    /// Tells the Intune update product types (catalog, custom and WinGet updates) from the Intune
    /// application ones.
    /// </summary>
    public static class IntuneProductTypeHelper
    {
        public static bool IsIntuneUpdate(ProductType productType)
        {
            return productType == ProductType.IntuneUpdate
                || productType == ProductType.IntuneCustomUpdate
                || productType == ProductType.IntuneWinGetUpdate;
        }
    }
}
