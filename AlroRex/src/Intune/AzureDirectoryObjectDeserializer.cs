/*
 * Reads a JSON object whose "value" array holds directory objects and turns each element into the
 * matching typed subclass. The lower-cased "@odata.type" of an element selects group, device,
 * service principal or user, and any other type becomes a plain AzureDirectoryObject. Writing is
 * not supported.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using TordeNia.Intune;

namespace AlroRex.Intune;

/// <summary>
/// Represents the AzureDirectoryObjectDeserializer class.
/// </summary>
public class AzureDirectoryObjectDeserializer : JsonConverter<List<AzureDirectoryObject>>
{
    public override List<AzureDirectoryObject> ReadJson(JsonReader reader, Type objectType, List<AzureDirectoryObject>? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        var returnValue = new List<AzureDirectoryObject>();
        var objecsList = JObject.Load(reader);

        // Elements keep the order of the "value" array.
        foreach (var each in objecsList["value"].Cast<JObject>())
        {
            // Lower-casing lets "#microsoft.graph.servicePrincipal" match the all-lower-case case
            // label.
            switch (each["@odata.type"].ToString().ToLower())
            {
                case "#microsoft.graph.group":
                    returnValue.Add(each.ToObject<AzureGroup>()!);
                    break;
                case "#microsoft.graph.device":
                    returnValue.Add(each.ToObject<AzureDeviceAccount>()!);
                    break;
                case "#microsoft.graph.serviceprincipal":
                    returnValue.Add(each.ToObject<AzureServiceAccount>()!);
                    break;
                case "#microsoft.graph.user":
                    returnValue.Add(each.ToObject<AzureUserAccount>()!);
                    break;
                default:
                    returnValue.Add(each.ToObject<AzureDirectoryObject>()!);
                    break;
            }
        }
        return returnValue;
    }
    public override void WriteJson(JsonWriter writer, List<AzureDirectoryObject> value, JsonSerializer serializer)
    {
        throw new NotSupportedException();
    }
    /// <summary>
    /// Returning false tells the serializer not to call WriteJson for this converter.
    /// </summary>
    public override bool CanWrite => false;
}
