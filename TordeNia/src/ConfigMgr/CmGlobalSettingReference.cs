/*
 * Points a requirement at a global setting through its authoring scope, logical names and data
 * type, plus nullable method and source types.
 */
#nullable enable

namespace TordeNia.ConfigMgr {
    public class CMGlobalSettingReference {
        public string? AuthoringScopeId { get; set; }
        public string? DataType { get; set; }
        public string? LogicalName { get; set; }
        public CMConfigurationItemSettingMethodType? Method { get; set; }
        public string? SettingLogicalName { get; set; }
        public CMConfigurationItemSettingSourceType? SettingSourceType { get; set; }
    }
}
