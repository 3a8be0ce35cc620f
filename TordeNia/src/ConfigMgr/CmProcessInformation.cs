/*
 * Names a process by its executable name and its display name.
 */
#nullable enable
namespace TordeNia.ConfigMgr {
    public class CMProcessInformation {
        public string? DisplayName { get; set; }
        public string? Name { get; set; }
    }
}
