/*
 * Carries the encryption metadata Graph expects for an uploaded app file, all as strings. The
 * constructor presets the "@odata.type" value so each new instance serializes with it.
 */
using Newtonsoft.Json;

namespace TordeNia.Intune;

public class FileEncryptionInfo
{
    public FileEncryptionInfo()
    {
        odatatype = "#microsoft.graph.fileEncryptionInfo";
    }

    [JsonProperty(PropertyName = "@odata.type")]
    public string odatatype { get; set; }

    public string encryptionKey { get; set; }
    public string initializationVector { get; set; }
    public string mac { get; set; }
    public string macKey { get; set; }
    public string profileIdentifier { get; set; }
    public string fileDigest { get; set; }
    public string fileDigestAlgorithm { get; set; }
}
