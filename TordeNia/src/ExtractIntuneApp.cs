/*
 * Carries one app's identifier, name, status, encryption key and initialization vector as plain
 * strings, with no defaults or validation.
 */
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class ExtractIntuneApp : Model<ExtractIntuneApp>
    {
        public string AppId { get; set; }
        public string AppName { get; set; }
        public string EncryptionKey { get; set; }
        public string HasEncryptionInfo { get; set; }
        public string InitializationVector { get; set; }
        public string Status { get; set; }
    }
}
