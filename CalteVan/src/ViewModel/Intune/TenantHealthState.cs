/*
 * Three-level health status of an Intune tenant.
 */
namespace CalteVan.ViewModel.Intune
{
    public enum TenantHealthState
    {
        Healthy,
        Expiring,
        Unhealthy
    }
}
