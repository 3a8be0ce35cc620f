/*
 * Carries a script's language, its text and whether it runs as 32-bit.
 */
#nullable enable

namespace TordeNia.ConfigMgr {
    public class CMScript {
        public CMScriptLanguage? Language { get; set; }
        public bool? RunAs32Bit { get; set; }
        public string? Text { get; set; }
    }
}
