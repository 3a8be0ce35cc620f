using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// The certificate shown in the certificate details dialog.
    /// </summary>
    public class CertificateWrapper : ModelWrapper<Certificate>
    {
        public CertificateWrapper(Certificate model) : base(model)
        {
        }
    }
}
