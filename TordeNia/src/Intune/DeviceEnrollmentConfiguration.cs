/*
 * Models an Intune device enrollment configuration as Graph returns it, with Clone producing a
 * copy whose two id collections are independent of the original. MemberwiseClone copies every
 * property shallowly, and then both collections are replaced, so adding or removing ids on one
 * copy leaves the other unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using evlaDex.Shared.Models;

namespace TordeNia.Intune;
public class DeviceEnrollmentConfiguration : Model<DeviceEnrollmentConfiguration>
{
    public string customErrorMessage { get; set; } = string.Empty;
    public string description { get; set; } = string.Empty;
    public string displayName { get; set; } = string.Empty;
    public bool allowDeviceResetOnInstallFailure { get; set; }
    public bool allowDeviceUseOnInstallFailure { get; set; }
    public bool allowLogCollectionOnInstallFailure { get; set; }
    public bool blockDeviceSetupRetryByUser { get; set; }
    public System.DateTime createdDateTime { get; set; }
    public bool disableUserStatusTrackingAfterFirstUser { get; set; }
    public int installProgressTimeoutInMinutes { get; set; }
    public System.DateTime lastModifiedDateTime { get; set; }
    public int priority { get; set; }
    public bool showInstallationProgress { get; set; }
    public bool trackInstallProgressForAutopilotOnly { get; set; }
    public int version { get; set; }
    public string id { get; set; } = string.Empty;

    [JsonProperty(PropertyName = "@odata.type")]
    public string odatatype { get; set; } = string.Empty;

    public ICollection<string> roleScopeTagIds { get; set; } = new List<string>();
    public ICollection<string> selectedMobileAppIds { get; set; } = new List<string>();

    public override DeviceEnrollmentConfiguration Clone()
    {
        var result = (DeviceEnrollmentConfiguration)MemberwiseClone();

        // A fresh list is made even when the source is empty, so the clone never shares a
        // collection instance; the clone always holds a List<string>, whatever collection type the
        // original used.
        result.roleScopeTagIds = new List<string>();
        if (roleScopeTagIds.Any())
            foreach (var id in roleScopeTagIds)
                result.roleScopeTagIds.Add(id);

        result.selectedMobileAppIds = new List<string>();
        if (selectedMobileAppIds.Any())
            foreach (var id in selectedMobileAppIds)
                result.selectedMobileAppIds.Add(id);

        return result;
    }
}
