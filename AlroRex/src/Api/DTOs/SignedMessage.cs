/*
 * Describes a signed message by its connection id, payload bytes, signature, hash algorithm and
 * RSA padding mode, with helpers that turn the Users API's padding and hash descriptions into the
 * System.Security.Cryptography types.
 */
using AlroRex.Exceptions;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using UsersApi = AlroRex.Cloud.Api.Users;

namespace AlroRex.Api.DTOs
{
    public class SignedMessage
    {
        /// <summary>
        /// Maps the Users API mode _0 to Pkcs1 and _1 to Pss; any other mode throws
        /// CloudApiException.
        /// </summary>
        private static RSASignaturePaddingMode GetSignaturePadding(UsersApi.RSASignaturePadding paddingMode)
        {
            switch (paddingMode.Mode)
            {
                case UsersApi.RSASignaturePaddingMode._0: return RSASignaturePaddingMode.Pkcs1;
                case UsersApi.RSASignaturePaddingMode._1: return RSASignaturePaddingMode.Pss;
                default:
                    throw new CloudApiException($"Unexpected padding mode: {paddingMode}");
            }
        } 

        /// <summary>
        /// Matches the algorithm name exactly and case-sensitively, so "SHA256" and "SHA512" are
        /// accepted while "sha256" or "SHA384" throws CloudApiException.
        /// </summary>
        private static HashAlgorithmName GetHashAlgorithm(UsersApi.HashAlgorithmName hashAlgorithm)
        {
            switch (hashAlgorithm.Name)
            {
                case "SHA256": return HashAlgorithmName.SHA256;
                case "SHA512": return HashAlgorithmName.SHA512;
                default:
                    throw new CloudApiException($"Unexpected hash algorithm: {hashAlgorithm}");
            }
        } 

        [DataMember(Name = "connectionId")]
        public string ConnectionId { get; set; }

        [DataMember(Name = "payload")]
        public byte[] Payload { get; set; }

        [DataMember(Name = "signature")]
        public byte[] Signature { get; set; }

        [DataMember(Name = "hashAlgorithm")]
        public HashAlgorithmName HashAlgorithm { get; set;}

        [DataMember(Name = "signaturePadding")]
        public RSASignaturePaddingMode SignaturePadding { get; set; }
    }
}
