/*
 * Describes the settings of a win32 app assignment: notification mode, restart timing, install
 * times and download priority, with odataType defaulting to the win32LobAppAssignmentSettings
 * Graph type. Clone deep-copies the nested restart and install-time objects. Equals is a full
 * comparison that includes install times. NeedsUpdated answers a narrower question: it leaves
 * install times out and returns false whenever the two objects carry different odataType values.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.ComponentModel;

namespace TordeNia.Intune
{
    public class mobileAppAssignmentSettings : evlaDex.Shared.Models.Model<mobileAppAssignmentSettings>, IEquatable<mobileAppAssignmentSettings>
    {
        /// <summary>
        /// Serialized as a name through the StringEnumConverter on the notifications property, not
        /// through this enum type.
        /// </summary>
        public enum mobileAppAssignmentSettingsNotification
        {
            showAll,
            showReboot,
            hideAll
        }

        [JsonProperty(PropertyName = "@odata.type")]
        public string odataType { get; set; } = "#microsoft.graph.win32LobAppAssignmentSettings";
        [JsonConverter(typeof(StringEnumConverter))]
        public mobileAppAssignmentSettingsNotification notifications { get; set; }
        /// <summary>
        /// Include forces a null restartSettings to be written as an explicit null in the JSON
        /// instead of being dropped.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Include,
            DefaultValueHandling = DefaultValueHandling.Include)]
        public mobileAppAssignmentSettingsRestartSettings restartSettings { get; set; }
        public enum win32LobAppDeliveryOptimizationPriority
        {
            [Description("Background")]
            notConfigured,
            [Description("Foreground")]
            foreground
        }
        public mobileAppAssignmentSettingsInstallTimeSettings installTimeSettings { get; set; }
        /// <summary>
        /// Download priority for app installation files.
        /// Null or notConfigured = assign to background, foreground = assign to foreground.
        /// https://learn.microsoft.com/en-us/graph/api/resources/intune-apps-win32lobappassignmentsettings?view=graph-rest-1.0
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public win32LobAppDeliveryOptimizationPriority deliveryOptimizationPriority { get; set; }

        /// <summary>
        /// Enums and the type string are copied by value, while restartSettings and
        /// installTimeSettings get their own clones and stay null when absent.
        /// </summary>
        public override mobileAppAssignmentSettings Clone()
        {
            mobileAppAssignmentSettings ret = new mobileAppAssignmentSettings();
            ret.odataType = this.odataType;
            ret.notifications = this.notifications;
            ret.deliveryOptimizationPriority = this.deliveryOptimizationPriority;
            if(this.restartSettings != null)
            {
                ret.restartSettings = this.restartSettings.Clone();
            }
            if(this.installTimeSettings != null)
            {
                ret.installTimeSettings = this.installTimeSettings.Clone();
            }
            return ret;
        }

        /// <summary>
        /// Returns false for a null other or a different odataType, compared ignoring case. If
        /// exactly one side has restartSettings, the result is true regardless of the rest.
        /// Otherwise any difference in notifications, priority or restart settings gives true.
        /// installTimeSettings plays no part here.
        /// </summary>
        public bool NeedsUpdated(mobileAppAssignmentSettings other)
        {
            if(other == null) { return false; }
            if(string.Compare(this.odataType, other.odataType, true) == 0)
            {                
                if(this.restartSettings == null && other.restartSettings == null)
                {
                    return this.notifications != other.notifications || this.deliveryOptimizationPriority != other.deliveryOptimizationPriority;
                }
                if(this.restartSettings != null && other.restartSettings != null)
                {
                    return !this.restartSettings.Equals(other.restartSettings) || this.notifications != other.notifications || this.deliveryOptimizationPriority != other.deliveryOptimizationPriority;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Requires a matching odataType (ignoring case), notifications and priority, then restart
        /// settings that are null on both sides or equal, then install times. For install times, a
        /// non-null side defers to its Equals and two nulls match. A null restartSettings here
        /// against a non-null one on the other side fails the check.
        /// </summary>
        public bool Equals(mobileAppAssignmentSettings other)
        {
            if(other == null) { return false; }
            if (string.Compare(this.odataType, other.odataType, true) == 0 && this.notifications == other.notifications && this.deliveryOptimizationPriority == other.deliveryOptimizationPriority)
            {
                if ((this.restartSettings == null && other.restartSettings == null) ||
                    (this.restartSettings != null && this.restartSettings.Equals(other.restartSettings)))
                {
                    if(installTimeSettings != null)
                    {
                        return installTimeSettings.Equals(other.installTimeSettings);
                    } else if(other.installTimeSettings == null)
                    {
                        return true;
                    }
                    return false;
                }
            }
            return false;
        }      

        public override string ToString()
        {
            // Install times are left out. A null restartSettings formats as empty and Trim removes
            // the trailing space, giving for example "[Notifications: showAll] [DO Priority:
            // notConfigured]".
            return string.Format("[Notifications: {0}] [DO Priority: {1}] {2}", this.notifications, this.deliveryOptimizationPriority, this.restartSettings).Trim();
        }
    }
}
