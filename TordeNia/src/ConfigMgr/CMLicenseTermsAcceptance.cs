/*
 * License acceptance states; Declined is zero, so a default-initialized value is Declined.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMLicenseTermsAcceptance
    {
        Declined = 0,
        Accepted = 1,
        Undetermined = 2
    }
}
