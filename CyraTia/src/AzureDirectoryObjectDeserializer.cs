/*
 * Converts a Graph directory-object collection response into a typed list. It loads the whole JSON
 * object, walks its value array, and picks a concrete subclass for each element from that
 * element's @odata.type discriminator. Writing is disabled, so the converter only reads.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TordeNia.Intune;
using System;
using System.Collections.Generic;

namespace CyraTia
{
  public class AzureDirectoryObjectDeserializer : JsonConverter<List<AzureDirectoryObject>>
  {
    public override List<AzureDirectoryObject> ReadJson(JsonReader reader, Type objectType, List<AzureDirectoryObject> existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
      List<AzureDirectoryObject> result = new List<AzureDirectoryObject>();
      // The input must be a JSON object with a value array. If value is missing, the foreach runs
      // over null and throws.
      JObject item = JObject.Load(reader);

      foreach (var member in item["value"])
      {
        // The discriminator is lower-cased before matching, so "#microsoft.graph.servicePrincipal"
        // hits the lower-case label. An element without @odata.type throws on ToString.
        switch (member["@odata.type"].ToString().ToLower())
        {
          case "#microsoft.graph.group":
            result.Add(member.ToObject<AzureGroup>());
            break;
          case "#microsoft.graph.device":
            result.Add(member.ToObject<AzureDeviceAccount>());
            break;
          case "#microsoft.graph.serviceprincipal":
            result.Add(member.ToObject<AzureServiceAccount>());
            break;
          case "#microsoft.graph.user":
            result.Add(member.ToObject<AzureUserAccount>());
            break;
          default:
            // Elements of unrecognised types fall back to the base type, so none are dropped.
            result.Add(member.ToObject<AzureDirectoryObject>());
            break;
        }
      }

      return result;
    }
    public override void WriteJson(JsonWriter writer, List<AzureDirectoryObject> value, JsonSerializer serializer)
    {
      throw new NotSupportedException();
    }

    public override bool CanWrite
    {
      get { return false; }
    }
  }
}
