/*
 * Builds an automatic assignment rule that starts with one filter per filter type, all in their
 * default state and sorted by type name. Clone copies the filters one by one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PelbeFen;
using evlaDex.Shared.Models;

namespace TordeNia.Intune;
/// <summary>
///     Defines an automatic assignment rule made of filters and the assignments to apply
/// </summary>
public class IntuneDynamicAssignmentRule : Model<IntuneDynamicAssignmentRule>
{
    public IntuneDynamicAssignmentRule()
    {
        PopulateDisabledFilters();
    }

    public IntuneDynamicAssignmentRule(string id)
    {
        PopulateDisabledFilters();
        // Property initializers have already run, so Id briefly holds a new random Guid before
        // this replaces it; a string that is not a Guid makes Guid.Parse throw.
        Id = Guid.Parse(id);
    }

    public Guid Id { get; set; } = Guid.NewGuid();

    public List<IntuneDynamicAssignmentFilter> Rules { get; set; } = new();

    public MobileAppAssignmentCollection Assignments { get; set; } = new();

    public string Description { get; set; }

    /// <summary>
    /// False when Assignments is null or holds no items.
    /// </summary>
    public bool HasAssignments =>
        Assignments != null && Assignments.Items.Any();

    public string Name { get; set; }

    private void PopulateDisabledFilters()
    {
        foreach (var filter in Enum.GetValues(typeof(Enums.IntuneADRFilterType)))
            Rules.Add(new IntuneDynamicAssignmentFilter((Enums.IntuneADRFilterType)filter));
        Rules.Sort();
    }

    public override IntuneDynamicAssignmentRule Clone()
    {
        var result = (IntuneDynamicAssignmentRule)MemberwiseClone();
        result.Assignments = Assignments.Clone();

        result.Rules = new List<IntuneDynamicAssignmentFilter>();
        foreach (var rule in Rules)
            result.Rules.Add(rule.Clone());

        return result;
    }
}
