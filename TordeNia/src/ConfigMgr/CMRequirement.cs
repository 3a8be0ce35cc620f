/*
 * Describes one requirement rule: its category, operator, values, severity, condition type and an
 * optional reference to the global setting it tests. Every member is nullable and stays null until
 * set.
 */
#nullable enable
using System;
using System.Collections.Generic;

namespace TordeNia.ConfigMgr {
    public class CMRequirement {
        public CMRequirementCategory? Category { get; set; }
        public List<string>? CMRequirementValues { get; set; }
        public CMGlobalSettingReference? CMGlobalSettingReference { get; set; }
        public string? Description { get; set; }
        public string? DisplayName { get; set; }
        public string? Id { get; set; }
        public bool? NonCompliantWhenSettingIsNotFound { get; set; }
        public string? Operator { get; set; }
        public CMNoncomplianceSeverity? Severity { get; set; }
        public CMGLobalConditionType? Type { get; set; }
    }
}
