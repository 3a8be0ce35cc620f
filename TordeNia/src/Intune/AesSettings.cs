/*
 * Holds an AES key and initialization vector as raw byte arrays.
 */
namespace TordeNia.Intune
{
    public class AesSettings
    {
        public byte[] EncryptionKey { get; set; }

        public byte[] InitializationVector { get; set; }
    }
}
