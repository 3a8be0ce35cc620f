using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace TordeNia.Intune
{
    public class IntuneRequirementJsonConverter : JsonConverter
    {
        /// <summary>
        /// These must stay all lower case, because the incoming type name is lower-cased before it
        /// is compared.
        /// </summary>
        private const string _oDataFileSystem = "#microsoft.graph.win32lobappfilesystemrequirement";
        private const string _oDataPowershell = "#microsoft.graph.win32lobapppowershellscriptrequirement";
        private const string _oDataRegistry = "#microsoft.graph.win32lobappregistryrequirement";

        public override bool CanConvert(System.Type objectType)
        {
            return objectType == typeof(RequirementRule);
        }

        /// <summary>
        /// The result is a RequirementRule array even though CanConvert matches the single
        /// RequirementRule type.
        /// </summary>
        public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue, JsonSerializer serializer)
        {
            List<RequirementRule> retVal = new List<RequirementRule>();

            if (reader.TokenType == JsonToken.Null) return null;

            JArray jArray = JArray.Load(reader);

            if (jArray != null)
            {
                foreach (var item in jArray)
                {
                    // An entry without @odata.type throws a NullReferenceException here.
                    switch (item["@odata.type"].ToString().ToLower())
                    {
                        case _oDataPowershell:
                            retVal.Add(item.ToObject<PowershellScriptRequirementRule>());
                            break;

                        case _oDataRegistry:
                            retVal.Add(item.ToObject<RegistryRequirementRule>());
                            break;

                        case _oDataFileSystem:
                            retVal.Add(item.ToObject<FileSystemRequirementRule>());
                            break;
                        default:
                            // An unknown type is kept as the base rule, so its subclass-only
                            // fields are dropped.
                            retVal.Add(item.ToObject<RequirementRule>());
                            break;
                    }
                }
            }
            return retVal.ToArray();
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Writing needs no special handling, because the concrete objects already carry their
            // own odata type.
            serializer.Serialize(writer, value);
        }
    }
}
