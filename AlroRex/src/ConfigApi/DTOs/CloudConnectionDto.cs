/*
 * Carries one cloud connection's customer, identifier, public key, publisher version and license.
 */
namespace AlroRex.ConfigApi.DTOs;

using System;
using System.Runtime.Serialization;

/// <summary>
/// Represents a cloud connection DTO.
/// </summary>
[DataContract]
public class CloudConnectionDto
{
    /// <summary>
    /// Without DataMember, data-contract serializers skip this property.
    /// </summary>
    public Guid CustomerId { get; set; }
    [DataMember] public string Id { get; set; }
    [DataMember] public string PublicKey { get; set; }
    [DataMember] public string PublisherVersion { get; set; }
    [DataMember] public string LicenseId { get; set; }
}
