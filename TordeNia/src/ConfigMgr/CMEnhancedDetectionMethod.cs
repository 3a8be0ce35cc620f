/*
 * Holds the enhanced detection method as a single optional XML string.
 */
#nullable enable
namespace TordeNia.ConfigMgr {
    public class CMEnhancedDetectionMethod {
        public string? Xml { get; set; }
    }
}
