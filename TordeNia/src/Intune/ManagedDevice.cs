/*
 * Models an Intune managed device from Graph, with checks for whether it is a Windows device and
 * whether it synced recently.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class ManagedDevice : AzureDirectoryObject
{
    public const int ActiveThreshold = -21;

    public ManagedDevice()
    {
        odatatype = "#deviceManagement/managedDevice";
    }

    public string odatacontext { get; set; }

    [JsonProperty(PropertyName = "@odata.type")]
    public string odatatype { get; set; }

    public string deviceName { get; set; }
    public DateTime lastSyncDateTime { get; set; }
    public string manufacturer { get; set; }
    public string model { get; set; }
    public string operatingSystem { get; set; }

    [JsonProperty(PropertyName = "detectedApps")]
    public List<DetectedApp> detectedApps { get; set; }

    /// <summary>
    /// Requires an id, a name, and an operating system equal to "Windows" ignoring case; a value
    /// like "Windows 10" does not match.
    /// </summary>
    public bool IsManagedWindowsDevice =>
        !string.IsNullOrWhiteSpace(id) &&
        !string.IsNullOrWhiteSpace(deviceName) &&
        string.Compare(operatingSystem, "Windows", true) == 0;

    /// <summary>
    /// Active when the last sync is later than 21 days before now: a sync 20 days ago counts, one
    /// 22 days ago does not.
    /// </summary>
    public bool IsActiveDevice =>
        DateTime.Compare(DateTime.Now.AddDays(ActiveThreshold), lastSyncDateTime) < 0;

    public override string ToString()
    {
        return @"Device:" + deviceName;
    }
}
