/*
 * Reads a JSON array of Intune Win32 detection rules and returns them as a DetectionRule array
 * whose elements are the concrete subclasses named by each element's "@odata.type". Writing falls
 * back to the serializer's default handling. CanConvert accepts only the exact DetectionRule type,
 * not its subclasses.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System;
using System.Collections.Generic;

namespace TordeNia.Intune
{
    public class IntuneDetectionJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return (objectType == typeof(DetectionRule));
        }

        /// <summary>
        /// The constants are all lowercase because the type read from JSON is lowercased before the
        /// switch.
        /// </summary>
        private const string _oDataPowershell = "#microsoft.graph.win32lobapppowershellscriptdetection";
        private const string _oDataRegistry = "#microsoft.graph.win32lobappregistrydetection";
        private const string _oDataProductCode = "#microsoft.graph.win32lobappproductcodedetection";
        private const string _oDataFileSystem = "#microsoft.graph.win32lobappfilesystemdetection";

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
            JsonSerializer serializer)
        {
            List<DetectionRule> rules = new List<DetectionRule>();

            // A JSON null yields null rather than an empty array.
            if (reader.TokenType == JsonToken.Null)
            {
                return null;
            }

            var ruleArray = JArray.Load(reader);

            if (ruleArray != null)
            {
                foreach (JObject target in ruleArray)
                {
                    // Each element must be a JSON object carrying "@odata.type". For example,
                    // "#microsoft.graph.win32LobAppFileSystemDetection" lowercases to match
                    // _oDataFileSystem and becomes a FileSystemDetectionRule. Any unlisted type is
                    // read as a plain DetectionRule that keeps only odatatype.
                    var listItemType = target["@odata.type"].ToString().ToLower();

                    switch (listItemType)
                    {
                        case _oDataPowershell:
                            rules.Add(target.ToObject<PowerShellScriptDetectionRule>());
                            break;
                        case _oDataRegistry:
                            rules.Add(target.ToObject<RegistryDetectionRule>());
                            break;
                        case _oDataProductCode:
                            rules.Add(target.ToObject<ProductCodeDetectionRule>());
                            break;
                        case _oDataFileSystem:
                            rules.Add(target.ToObject<FileSystemDetectionRule>());
                            break;
                        default:
                            rules.Add(target.ToObject<DetectionRule>());
                            break;
                    }
                }
            }

            return rules.ToArray();
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }
    }
}
