/*
 * Which certificate, if any, code signing uses.
 */
namespace CalteVan.ViewModel.ConfigMgr
{
    public enum CodeSigningMode
    {
        None,
        WsusCertificate,
        CustomCertificate
    }
}
