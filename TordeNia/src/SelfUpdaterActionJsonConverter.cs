/*
 * Reads and writes SelfUpdaterAction values as JSON, choosing the concrete subclass from an
 * "actionType" property. ReadJson accepts an array or a single object and turns each element into
 * a RegistryAction, ServiceAction or TaskAction through DeserializeSelfUpdaterAction. It then
 * returns an array, a list or the first item, depending on the requested type. WriteJson puts the
 * discriminator back, taking it from ActionType for a single action and inferring it from field
 * names for collections.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
    internal class SelfUpdaterActionJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(SelfUpdaterAction) ||
                   objectType == typeof(SelfUpdaterAction[]) ||
                   objectType == typeof(List<SelfUpdaterAction>);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Any other start token, such as null or a scalar, leaves this list empty, so the
            // result is an empty array, an empty list or null.
            var actions = new List<SelfUpdaterAction>();

            // Handle array input
            if (reader.TokenType == JsonToken.StartArray)
            {
                var jsonArray = JArray.Load(reader);
                if (jsonArray != null)
                {
                    foreach (JObject actionObj in jsonArray)
                    {
                        var action = DeserializeSelfUpdaterAction(actionObj, serializer);
                        // Elements with an unknown type, or that fail to convert, come back null
                        // and are skipped, so the result can be shorter than the input array.
                        if (action != null)
                        {
                            actions.Add(action);
                        }
                    }
                }
            }
            // Handle single object input
            else if (reader.TokenType == JsonToken.StartObject)
            {
                var jsonObject = JObject.Load(reader);
                var action = DeserializeSelfUpdaterAction(jsonObject, serializer);
                if (action != null)
                {
                    actions.Add(action);
                }
            }

            // Return based on requested type
            if (objectType.IsArray)
            {
                return actions.ToArray();
            }
            else if (objectType == typeof(List<SelfUpdaterAction>))
            {
                return actions;
            }
            else
            {
                // Return first action or null
                return actions.FirstOrDefault();
            }
        }
        private SelfUpdaterAction DeserializeSelfUpdaterAction(JObject actionObj, JsonSerializer serializer)
        {
            try
            {
                var actionType = actionObj["actionType"]?.ToString();

                // Matching is exact and case-sensitive: "registryaction" or a missing actionType
                // falls through to null. Each known name maps to its concrete class, which is
                // converted with the same serializer.
                return actionType switch
                {
                    "RegistryAction" => actionObj.ToObject<RegistryAction>(serializer),
                    "ServiceAction" => actionObj.ToObject<ServiceAction>(serializer),
                    "TaskAction" => actionObj.ToObject<TaskAction>(serializer),
                    _ => null
                };
            }
            catch (Exception)
            {
                // Any conversion error is swallowed and reported as null, which both callers treat
                // as an element to skip.
                return null;
            }
        }


        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            if (value == null)
            {
                writer.WriteNull();
                return;
            }

            // Handle single action
            if (value is SelfUpdaterAction action)
            {
                var obj = JObject.FromObject(value, serializer);
                // Sets the discriminator from ActionType, overwriting whatever the default
                // serialization wrote under that name, so ReadJson can later pick the subclass.
                obj["actionType"] = action.ActionType;
                obj.WriteTo(writer);
            }
            else
            {
                // Handle collections for serialization
                var jsonArray = JArray.FromObject(value, serializer);
                foreach (var item in jsonArray.OfType<JObject>())
                {
                    // Items get a type by probing field names in this order. An item with both
                    // registryKey and serviceName becomes RegistryAction. An item with none of the
                    // probed fields keeps whatever actionType it was serialized with.
                    if (item["registryKey"] != null || item["registryValue"] != null)
                    {
                        item["actionType"] = "RegistryAction";
                    }
                    else if (item["serviceName"] != null)
                    {
                        item["actionType"] = "ServiceAction";
                    }
                    else if (item["taskName"] != null)
                    {
                        item["actionType"] = "TaskAction";
                    }
                }
                jsonArray.WriteTo(writer);
            }
        }
    }
}
