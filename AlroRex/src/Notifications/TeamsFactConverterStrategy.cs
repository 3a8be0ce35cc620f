/*
 * Renders one fact as a JSON object with its key as "name" and its value as "value", both
 * converted to string and JSON-escaped.
 */
using Newtonsoft.Json;
using System;

namespace AlroRex.Notifications
{
    public class TeamsFactConverterStrategy : IFactConverter
    {
        public string ConvertToString(Fact section)
        {
            return string.Format("{{\"name\": {0}, \"value\": {1}}}",
                JsonConvert.ToString(Convert.ToString(section.Key)),
                JsonConvert.ToString(Convert.ToString(section.Value)));
        }
    }
}
