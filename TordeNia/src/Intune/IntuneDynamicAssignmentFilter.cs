/*
 * Describes one filter of an automatic assignment rule: a filter type plus a list of candidate
 * values, each switched on or off. The type-taking constructor fills the defaults for that type,
 * and turning Enabled off resets the values to those defaults. FriendlyRule, GetFilterValues and
 * ToString join the enabled values into text, and CompareTo orders filters by type name so a rule
 * can sort them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using PelbeFen;
using evlaDex.Shared.Models;

namespace TordeNia.Intune;
[JsonConverter(typeof(IntuneDynamicAssignmentFilterConverter))]
public class IntuneDynamicAssignmentFilter : Model<IntuneDynamicAssignmentFilter>, IComparable<IntuneDynamicAssignmentFilter>
{
    private bool _enabled;

    /// <summary>
    /// Leaves Values empty and FilterType at its default value.
    /// </summary>
    public IntuneDynamicAssignmentFilter()
    {
    }

    public IntuneDynamicAssignmentFilter(Enums.IntuneADRFilterType filterType)
    {
        FilterType = filterType;
        SetFilterDefaults();
    }

    public List<IntuneADRFilterValue> Values { get; set; } = new();

    public bool Enabled
    {
        get => _enabled;
        set
        {
            // Unchanged assignments are ignored, so setting false on an already disabled filter
            // keeps its values.
            if (_enabled == value) return;

            _enabled = value;

            if (!_enabled)
                SetFilterDefaults();
        }
    }

    public Enums.IntuneADRFilterType FilterType { get; set; }

    public string FriendlyRule => GetJoinedValues(", ");

    private string GetJoinedValues(string separator)
    {
        // Returns null rather than an empty string when no value is enabled, so ToString and
        // GetFilterValues can return null too.
        if (!Values.Any(x => x.Enabled))
            return null;
        return string.Join(separator, Values.Where(i => i.Enabled).Select(i => i.Value));
    }

    private void SetFilterDefaults()
    {
        Values.Clear();

        // HasCVE gets a true value that is enabled and a false value that is not, so a fresh
        // HasCVE filter reads "True". Severity and UpdateClassification get one disabled value per
        // enum member, while Title and any other type stay empty.
        switch (FilterType)
        {
            default:
                return;
            case Enums.IntuneADRFilterType.HasCVE:
            {
                var yesRule = new IntuneADRFilterValue { Value = true, Enabled = true };
                var noRule = new IntuneADRFilterValue { Value = false, Enabled = false };

                Values.Add(yesRule);
                Values.Add(noRule);

                return;
            }
            case Enums.IntuneADRFilterType.Severity:
            {
                foreach (var value in Enum.GetValues(typeof(Enums.WsusSecurityRating)))
                {
                    var rule = new IntuneADRFilterValue { Value = value };
                    Values.Add(rule);
                }
                return;
            }
            case Enums.IntuneADRFilterType.UpdateClassification:
            {
                foreach (var value in Enum.GetValues(typeof(Enums.WsusPackageUpdateClassification)))
                {
                    var rule = new IntuneADRFilterValue { Value = value };
                    Values.Add(rule);
                }
                return;
            }
            case Enums.IntuneADRFilterType.Title:
                break;
        }
    }

    public override IntuneDynamicAssignmentFilter Clone()
    {
        var result = (IntuneDynamicAssignmentFilter)MemberwiseClone();
        result.Values = new List<IntuneADRFilterValue>();
        foreach (var val in Values)
            result.Values.Add(val.Clone());

        return result;
    }

    public int CompareTo(IntuneDynamicAssignmentFilter that)
    {
        // Compares the enum names as strings, so the order follows the names rather than the
        // numeric values.
        return FilterType.ToString().CompareTo(that.FilterType.ToString());
    }

    public string GetFilterValues()
    {
        return GetJoinedValues(",");
    }

    public override string ToString()
    {
        return GetFilterValues();
    }
}

public class IntuneADRFilterValue : Model<IntuneADRFilterValue>
{
    public bool Enabled { get; set; }

    public object Value { get; set; }
}
