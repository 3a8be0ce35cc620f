/*
 * Chooses the custom app properties target, or naming convention only.
 */
namespace CalteVan.ViewModel
{
    public enum CustomAppPropertiesMode
    {
        ConfigMgr,
        Intune,
        NamingConventionOnly
    }
}
