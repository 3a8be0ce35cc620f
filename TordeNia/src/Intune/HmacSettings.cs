/*
 * Holds a MAC value and its key as raw bytes; either may be null.
 */
namespace TordeNia.Intune;
public class HmacSettings
{
    public byte[]? Hmac { get; set; }
    public byte[]? HmacKey { get; set; }
}
