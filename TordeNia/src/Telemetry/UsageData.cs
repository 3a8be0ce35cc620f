/*
 * Base for the telemetry records, giving each a LastSync time and two reflection-driven operations
 * over the public properties of the runtime type, so subclass properties are included. Prune sets
 * to null every writable property lacking MandatoryTelemetry; ResetProperties gives each writable
 * ResettableTelemetry property a newly created default value.
 */
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Reflection;

namespace TordeNia.Telemetry
{
    public abstract class UsageData
    {
        /// <summary>
        /// Starts as the UTC creation time and, being mandatory, survives Prune.
        /// </summary>
        [JsonProperty("lastsync")]
        [MandatoryTelemetry]
        public DateTime LastSync { get; set; } = DateTime.UtcNow;

        /// <summary>
        /// Names of the properties that hold a value, so the ones that the JSON carries; null
        /// values, as Prune leaves them, are not listed.
        /// </summary>
        [JsonIgnore]
        public System.Collections.Generic.List<string> PropertiesToSerialize =>
            GetType().GetProperties()
                .Where(p => p.GetIndexParameters().Length == 0 && !p.GetCustomAttributes(typeof(JsonIgnoreAttribute), true).Any() && p.GetValue(this) != null)
                .Select(p => p.Name)
                .ToList();

        public virtual void Prune()
        {
            var properties = GetType().GetProperties();

            foreach (var property in properties)
            {
                if (property.CanWrite && !property.GetCustomAttributes(typeof(MandatoryTelemetryAttribute), true).Any())
                {
                    // For a value-type property such as an int, the null arrives as its default,
                    // 0.
                    property.SetValue(this, null);
                }
            }
        }

        public virtual void ResetProperties()
        {
            var properties = GetType().GetProperties();

            foreach (var property in properties)
            {
                if (property.CanWrite && property.GetCustomAttributes(typeof(ResettableTelemetryAttribute), true).Any())
                {
                    // For int and long properties this yields 0.
                    property.SetValue(this, Activator.CreateInstance(property.PropertyType));
                }
            }
        }
    }
}
