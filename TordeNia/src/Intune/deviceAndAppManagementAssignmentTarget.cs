/*
 * Represents the target of an Intune assignment, whose kind lives only in the "@odata.type"
 * string, which TargetType reads and writes as an enum. Group id and filter fields are serialized,
 * while the filter and group names are kept locally only. Equality compares the type string, the
 * group id and the target kind.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using evlaDex.Shared.Models;

namespace TordeNia.Intune;
public class deviceAndAppManagementAssignmentTarget : Model<deviceAndAppManagementAssignmentTarget>,
    IEquatable<deviceAndAppManagementAssignmentTarget>
{
    [JsonProperty(PropertyName = "@odata.type")]
    public string odataType { get; set; } = @"#microsoft.graph.groupAssignmentTarget";

    [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
    public string deviceAndAppManagementAssignmentFilterId { get; set; }

    /// <summary>
    /// A non-nullable enum is never null, so it is always written, as its name, for example "none"
    /// for the default.
    /// </summary>
    [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
    [JsonConverter(typeof(StringEnumConverter))]
    public FilterType deviceAndAppManagementAssignmentFilterType { get; set; }

    [JsonIgnore] public string filterName { get; set; }

    [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
    public string groupId { get; set; }

    [JsonIgnore] public string groupName { get; set; } = string.Empty;

    [JsonIgnore]
    public GroupType TargetType
    {
        get
        {
            // Any unrecognised type string reads as IncludedGroup.
            switch (odataType)
            {
                case "#microsoft.graph.groupAssignmentTarget":
                    return GroupType.IncludedGroup;
                case "#microsoft.graph.exclusionGroupAssignmentTarget":
                    return GroupType.ExcludedGroup;
                case "#microsoft.graph.allLicensedUsersAssignmentTarget":
                    return GroupType.AllUsers;
                case "#microsoft.graph.allDevicesAssignmentTarget":
                    return GroupType.AllDevices;
                default:
                    return GroupType.IncludedGroup;
            }
        }
        set
        {
            // IncluedGroup and ExcluedGroup write the same strings as IncludedGroup and
            // ExcludedGroup, so reading back returns the latter two. A value outside the listed
            // members leaves odataType unchanged.
            switch (value)
            {
                default:
                    return;
                case GroupType.IncludedGroup:
                    odataType = "#microsoft.graph.groupAssignmentTarget";
                    break;
                case GroupType.IncluedGroup:
                    odataType = "#microsoft.graph.groupAssignmentTarget";
                    break;
                case GroupType.ExcludedGroup:
                    odataType = "#microsoft.graph.exclusionGroupAssignmentTarget";
                    break;
                case GroupType.ExcluedGroup:
                    odataType = "#microsoft.graph.exclusionGroupAssignmentTarget";
                    break;
                case GroupType.AllUsers:
                    odataType = "#microsoft.graph.allLicensedUsersAssignmentTarget";
                    break;
                case GroupType.AllDevices:
                    odataType = "#microsoft.graph.allDevicesAssignmentTarget";
                    break;
            }
        }
    }

    public bool Equals(deviceAndAppManagementAssignmentTarget other)
    {
        // Type strings and group ids compare ignoring case, and two null group ids count as equal.
        return other != null && string.Compare(odataType, other.odataType, true) == 0
                             && string.Compare(groupId, other.groupId, true) == 0
                             && TargetType == other.TargetType;
    }

    public override string ToString()
    {
        // Prefers groupName, then groupId, else empty: an all-devices target with neither prints
        // "AllDevices:", and a group named Sales prints "IncludedGroup:Sales".
        var name = !string.IsNullOrEmpty(groupName) ? groupName : !string.IsNullOrEmpty(groupId) ? groupId : string.Empty;
        return string.Format("{0}:{1}", TargetType, name);
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum FilterType
    {
        none = 0,
        include = 1,
        exclude = 2
    }

    public enum GroupType
    {
        IncluedGroup = 0,
        IncludedGroup = 1,
        ExcluedGroup = 2,
        ExcludedGroup = 3,
        AllUsers = 4,
        AllDevices = 5
    }
}
