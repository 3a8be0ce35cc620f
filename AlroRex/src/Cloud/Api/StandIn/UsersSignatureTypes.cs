// Plain stand-in for the generated client of the vendor's cloud API (Users), written for this project: the signature
// DTOs that SignedMessage maps from, with only the members it reads. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Users
{
    public class RSASignaturePadding
    {
        public RSASignaturePaddingMode Mode { get; set; }
    }

    public class HashAlgorithmName
    {
        public string Name { get; set; }
    }
}
