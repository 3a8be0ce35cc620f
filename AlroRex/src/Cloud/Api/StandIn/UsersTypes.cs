// Plain stand-in for the generated client of the vendor's cloud API (Users), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Users
{
    public class BillingInfo
    {
    }

    public enum CustomerLicense
    {
    }

    public enum CustomerType
    {
    }

    public class GetPublisherAccessTokenRequestModel
    {
        public string ConnectionId { get; set; }
        public System.Guid CustomerId { get; set; }
        public byte[] Payload { get; set; }
        public byte[] Signature { get; set; }
        public string HashAlgorithm { get; set; }
        public RSASignaturePaddingMode SignaturePaddingMode { get; set; }
    }

    public enum RSASignaturePaddingMode
    {
        _0 = 0,
        _1 = 1,
    }

    public class GetPublisherAccessTokenResponseModel
    {
        public byte[] Payload { get; set; }
        public byte[] Signature { get; set; }
    }

    public class ConnectPublisherModel
    {
        public string DisplayName { get; set; }
        public string ConnectionId { get; set; }
        public string ScopeId { get; set; }
        public string PublisherVersion { get; set; }
        public string LicenseId { get; set; }
        public string PublisherPublicKey { get; set; }
        public bool MigrationEnabled { get; set; }
    }

    public class ConnectPublisherResponseModel
    {
        public string PrimaryServerPublicKey { get; set; }
        public string SecondaryServerPublicKey { get; set; }
        public bool MigrationEnabled { get; set; }
    }
}
