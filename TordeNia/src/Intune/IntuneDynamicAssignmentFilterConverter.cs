using Newtonsoft.Json.Linq;
using TordeNia;
using Newtonsoft.Json;
using PelbeFen;
using System;
using System.Collections.Generic;


namespace TordeNia.Intune
{
    /// <summary>
    /// Writes a filter as an object whose Values entries each carry a ValueType tag next to the
    /// value, so that ReadJson can rebuild the typed enum or primitive.
    /// </summary>
    public class IntuneDynamicAssignmentFilterConverter : JsonConverter<IntuneDynamicAssignmentFilter>
    {
        public override void WriteJson(JsonWriter writer,
            IntuneDynamicAssignmentFilter value, JsonSerializer serializer)
        {
            if (value == null)
            {
                writer.WriteNull(); return;
            }

            var jObj = new JObject();
            jObj["Enabled"] = value.Enabled;
            jObj["FilterType"] = value.FilterType.ToString();

            // A null Values list throws here, because it is enumerated without a check.
            var arr = new JArray();
            foreach (var v in value.Values)
            {
                var item = new JObject();
                item["Enabled"] = v.Enabled;

                // The switch is on the filter's type, not on each value's own type, so a value
                // whose runtime type does not match FilterType is written with Enabled only and no
                // Value or ValueType.
                switch (value.FilterType)
                {
                    case Enums.IntuneADRFilterType.Severity:
                        if (v.Value is Enums.WsusSecurityRating r)
                        {
                            item["Value"] = r.ToString();
                            item["ValueType"] = "SecurityRating";
                        }
                        break;
                    case Enums.IntuneADRFilterType.UpdateClassification:
                        if (v.Value is Enums.WsusPackageUpdateClassification c)
                        {
                            item["Value"] = c.ToString();
                            item["ValueType"] = "PackageUpdateClassification";
                        }
                        break;
                    case Enums.IntuneADRFilterType.HasCVE:
                        if (v.Value is bool b)
                        {
                            item["Value"] = b;
                            item["ValueType"] = nameof(Boolean);
                        }
                        break;
                    case Enums.IntuneADRFilterType.Title:
                        if (v.Value is string str)
                        {
                            item["Value"] = str;
                            item["ValueType"] = nameof(String);
                        }
                        break;
                    default:
                        // Other filter types fall back to the value's own serialization; a null
                        // value is written as an empty string with ValueType "Object".
                        item["Value"] = JToken.FromObject(v.Value ?? "");
                        item["ValueType"] = v.Value?.GetType().Name ?? "Object";
                        break;
                }

                arr.Add(item);
            }

            jObj["Values"] = arr;

            jObj.WriteTo(writer);
        }

        // Deserialization: correctly handle each typed value
        public override IntuneDynamicAssignmentFilter ReadJson(JsonReader reader, Type objectType,
            IntuneDynamicAssignmentFilter existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            // A JSON null gives a null filter rather than an empty one.
            if (reader.TokenType == JsonToken.Null)
                return null;

            var jObj = JObject.Load(reader);
            var result = new IntuneDynamicAssignmentFilter();

            // Enabled
            result.Enabled = jObj["Enabled"]?.Value<bool>() ?? false;

            // FilterType
            var filterTypeStr = jObj["FilterType"]?.Value<string>();
            // An unknown or missing FilterType leaves the default enum value in place, and that
            // default then picks the switch branch used for every value below.
            if (Enum.TryParse(filterTypeStr, out Enums.IntuneADRFilterType filterType))
                result.FilterType = filterType;

            // Values
            if (jObj["Values"] is JArray valuesArr)
            {
                // Values stays as the constructor leaves it when the JSON has no Values array.
                result.Values = new List<IntuneADRFilterValue>();

                foreach (var jToken in valuesArr)
                {
                    var valueObj = new IntuneADRFilterValue();

                    // Enabled
                    valueObj.Enabled = jToken["Enabled"]?.Value<bool>() ?? false;

                    // Value
                    var valueStr = jToken["Value"]?.Value<string>();
                    // ValueType is read but not used; only FilterType decides how each value is
                    // parsed.
                    var valueType = jToken["ValueType"]?.Value<string>();

                    // Parse typed enums / primitives
                    switch (result.FilterType)
                    {
                        case Enums.IntuneADRFilterType.Severity:
                            if (Enum.TryParse(valueStr, out Enums.WsusSecurityRating sec))
                                valueObj.Value = sec;
                            break;
                        case Enums.IntuneADRFilterType.UpdateClassification:
                            if (Enum.TryParse(valueStr, out Enums.WsusPackageUpdateClassification pkg))
                                valueObj.Value = pkg;
                            break;
                        case Enums.IntuneADRFilterType.HasCVE:
                            // Value<bool> throws if the token is not a boolean or a string that
                            // can be converted to one.
                            if (jToken["Value"] != null)
                            valueObj.Value = jToken["Value"].Value<bool>();
                            break;
                        case Enums.IntuneADRFilterType.Title:
                            // A missing value in a String filter becomes an empty string rather
                            // than null.
                            valueObj.Value = valueStr ?? "";
                            break;
                        default:
                            valueObj.Value = jToken["Value"]?.ToObject<object>();
                            break;
                    }

                    result.Values.Add(valueObj);
                }
            }

            return result;
        }
    }
}
