using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.UpdateServices.Administration;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Services;

/// <summary>
/// The assignments that a tenant's dynamic assignment rules (ADR) give an Intune update. A
/// published update names the rules it matched in its notes as "PmpAdrId:{rule id}" tags.
/// </summary>
public static partial class IntuneADRHelper
{
    private static readonly Regex AdrTag = new Regex(@"PmpAdrId:([0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12})");

    /// <summary>The ids of the rules with assignments that the package matches.</summary>
    public static List<Guid> GetADRIdsFromRuleEvaluation(SoftwareDistributionPackage sdp, List<IntuneDynamicAssignmentRule> rules, VelverenLogger logger = null)
    {
        var ids = rules.Where(rule => rule.HasAssignments && EvaluateRules(rule, sdp)).Select(rule => rule.Id).ToList();
        logger?.LogDebug($"{sdp.Title} matches {ids.Count} dynamic assignment rule(s).");
        return ids;
    }

    /// <summary>The assignments of the given rules, each target once.</summary>
    public static MobileAppAssignmentCollection GetAssignmentsFromADRIds(IEnumerable<Guid> adrIds, List<IntuneDynamicAssignmentRule> rules, VelverenLogger logger = null)
    {
        var result = new MobileAppAssignmentCollection();
        foreach (var rule in rules.Where(rule => adrIds.Contains(rule.Id) && rule.HasAssignments))
        {
            foreach (var assignment in rule.Assignments.Items.Where(assignment => !result.Items.Any(existing => existing.SameAs(assignment))))
            {
                result.Items.Add(assignment.Clone());
            }
        }

        logger?.LogDebug($"{result.Items.Count} assignment(s) come from dynamic assignment rules.");
        return result;
    }

    public static MobileAppAssignmentCollection GetAssignmentsFromRuleEvaluation(SoftwareDistributionPackage sdp, List<IntuneDynamicAssignmentRule> rules, VelverenLogger logger = null) =>
        GetAssignmentsFromADRIds(GetADRIdsFromRuleEvaluation(sdp, rules, logger), rules, logger);

    /// <summary>
    /// The rule assignments (Dynamic) and the product's own assignments (Static); a product
    /// assignment that a rule already gives is left out.
    /// </summary>
    public static Dictionary<IntuneAssignmentSource, MobileAppAssignmentCollection> ResolveAssignmentsToPublish(MobileAppAssignmentCollection adrAssignments,
        MobileAppAssignmentCollection productAssignments, VelverenLogger logger = null)
    {
        var dynamicAssignments = adrAssignments ?? new MobileAppAssignmentCollection();
        var staticAssignments = new MobileAppAssignmentCollection(productAssignments.Items.Where(assignment => !dynamicAssignments.Items.Any(adr => adr.SameAs(assignment))));
        logger?.LogDebug($"Assignments to publish: {dynamicAssignments.Items.Count} from rules, {staticAssignments.Items.Count} of the product.");
        return new Dictionary<IntuneAssignmentSource, MobileAppAssignmentCollection>
        {
            [IntuneAssignmentSource.Dynamic] = dynamicAssignments,
            [IntuneAssignmentSource.Static] = staticAssignments
        };
    }

    /// <summary>The rule ids tagged in the notes of a published update.</summary>
    public static List<Guid> ExtractADRGuid(string notes) =>
        AdrTag.Matches(notes ?? string.Empty).Cast<Match>().Select(match => Guid.Parse(match.Groups[1].Value)).Distinct().ToList();

    /// <summary>The assignments of the rules in the first list that are not in the second.</summary>
    public static MobileAppAssignmentCollection GetUniqueAssignmentsFromIds(List<Guid> oldAdrIds, List<Guid> newAdrIds, List<IntuneDynamicAssignmentRule> rules) =>
        GetAssignmentsFromADRIds(oldAdrIds.Except(newAdrIds), rules);

    /// <summary>The assignments that none of the redundant ones stands for.</summary>
    public static MobileAppAssignmentCollection RemoveRedundantAssignments(IEnumerable<MobileAppAssignment> assignments, MobileAppAssignmentCollection redundant) =>
        new MobileAppAssignmentCollection(assignments.Where(assignment => !redundant.Items.Any(item => item.SameAs(assignment))));

    /// <summary>The assignments of an app that one of the rule assignments stands for.</summary>
    public static MobileAppAssignmentCollection GetMatchingAssignments(List<MobileAppAssignment> adrAssignments, IEnumerable<MobileAppAssignment> appAssignments) =>
        new MobileAppAssignmentCollection(appAssignments.Where(assignment => adrAssignments.Any(adr => adr.SameAs(assignment))));
}
