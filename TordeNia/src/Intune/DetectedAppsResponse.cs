/*
 * Holds the apps Graph detected on one managed device. On status 200, GetData hands back the
 * deserialized list itself, not a copy; any other status gives an empty list.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune;

public class DetectedAppsResponse : GraphResponseBase, IDataSelector<DetectedApp>
{
    public bodyType? body { get; set; }

    public List<DetectedApp> GetData()
    {
        return status == 200 ? body.detectedApps : new List<DetectedApp>();
    }

    public override string ToString()
    {
        // Falls back to the base description when no body was deserialized.
        return body == null ? base.ToString() : $"{body.detectedApps.Count} detected Apps on {body.deviceName}";
    }

    public class bodyType
    {
        [JsonProperty(PropertyName = "@odata.context")]
        public string context { get; set; } = string.Empty;

        public string deviceName { get; set; } = string.Empty;

        public List<DetectedApp> detectedApps { get; } = new();
    }
}
