/*
 * Lists two RSA public key format choices, RsaPublicKey and SubjectPublicKeyInfo.
 */
namespace AlroRex.Extensions
{
    public enum RsaPublicKeyFormat
    {
        RsaPublicKey,
        SubjectPublicKeyInfo
    }
}
