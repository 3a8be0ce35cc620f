/*
 * Carries a cloud connection's id, public key, publisher version and license id for serialization.
 */
using System;
using System.Runtime.Serialization;

namespace AlroRex.Api.DTOs
{
    [DataContract]
    public class CloudConnectionDto
    {
        /// <summary>
        /// Without [DataMember] inside a [DataContract] class, this property is left out when
        /// serialized.
        /// </summary>
        public Guid CustomerId { get; set; }
        [DataMember]
        public string Id { get; set; }
        [DataMember]
        public string PublicKey { get; set; }
        [DataMember]
        public string PublisherVersion { get; set; }
        [DataMember]
        public string LicenseId { get; set; }
    }
}
