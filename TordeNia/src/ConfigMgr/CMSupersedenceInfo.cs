/*
 * Names a superseded application and deployment type, with enforce and active flags defaulting to
 * false.
 */
#nullable enable
namespace TordeNia.ConfigMgr {
    public class CMSupersedenceInfo {
        public string? ApplicationModelName { get; set; }
        public string? DeploymentTypeModelName { get; set; }
        public bool Enforce { get; set; }
        public bool IsActive  { get; set; }
    }
}
