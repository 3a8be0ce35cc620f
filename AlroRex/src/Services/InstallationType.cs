/*
 * Three install layouts: service with UI, service alone, or UI alone.
 */
namespace AlroRex.Services
{
    public enum InstallationType
    {
        ServiceAndUi,
        ServiceOnly,
        UiOnly
    }
}
