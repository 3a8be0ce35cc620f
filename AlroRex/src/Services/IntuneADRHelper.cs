using System;
using System.Linq;
using Microsoft.UpdateServices.Administration;
using TordeNia.Intune;
using TorriLor;
using static PelbeFen.Enums;

namespace AlroRex.Services;

/// <summary>
/// Evaluates an Intune dynamic assignment rule against a catalog package.
/// </summary>
public static partial class IntuneADRHelper
{
    /// <summary>
    /// Every enabled filter of the rule must match; a filter matches when any of its enabled values
    /// does. A title value matches when the title contains it, ignoring case.
    /// </summary>
    public static bool EvaluateRules(IntuneDynamicAssignmentRule rule, SoftwareDistributionPackage sdp)
    {
        return rule.Rules.Where(filter => filter.Enabled).All(filter =>
            filter.Values.Where(v => v.Enabled && v.Value != null).Any(v => filter.FilterType switch
            {
                IntuneADRFilterType.Severity => Equals(v.Value, sdp.GetSecurityRating()),
                IntuneADRFilterType.UpdateClassification => Equals(v.Value, sdp.GetClassification()),
                IntuneADRFilterType.HasCVE => Equals(v.Value, sdp.GetCves().Count > 0),
                IntuneADRFilterType.Title => (sdp.Title ?? string.Empty).IndexOf(v.Value.ToString(), StringComparison.OrdinalIgnoreCase) >= 0,
                _ => false
            }));
    }
}
