/*
 * Pairs an installer exit code number with its class, name and description.
 */
#nullable enable

namespace TordeNia.ConfigMgr {
    public class CMExitCode {
        public CMExitCodeClass Class { get; set; }
        public int Code { get; set; }
        public string? Description { get; set; }
        public string? Name { get; set; }
    }
}
