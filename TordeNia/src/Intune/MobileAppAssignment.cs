/*
 * Models one app assignment: an install intent, a target, optional settings, and the source it
 * came from. It is serialized with Newtonsoft.Json, and both enums are written as their names.
 * Clean trims the settings to what the intent uses and normalizes the install times. Clone builds
 * a deep copy through the target's and the settings' own Clone. The three comparisons differ in
 * strictness: Equals checks intent, target, settings, source and sourceId; SameAs checks only
 * intent and group id; IsSameTargetGroup checks only who is targeted. None of the three compares
 * id.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace TordeNia.Intune
{
    public class MobileAppAssignment : evlaDex.Shared.Models.Model<MobileAppAssignment>, IEquatable<MobileAppAssignment>
    {
        /// <summary>
        /// StringEnumConverter on the enum type makes values such as availableWithoutEnrollment
        /// appear in JSON by name rather than as a number.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum installIntent
        {
            available,
            required,
            uninstall,
            availableWithoutEnrollment
        }
        [JsonConverter(typeof(StringEnumConverter))]
        public enum deviceAndAppManagementAssignmentSource
        {
            direct,
            policySets
        }

        /// <summary>
        /// Starts as an empty string rather than null, so a freshly constructed assignment never
        /// has a null id.
        /// </summary>
        public string id { get; set; } = string.Empty;
        public installIntent intent { get; set; }
        public mobileAppAssignmentSettings settings { get; set; }
        public deviceAndAppManagementAssignmentSource source { get; set; }
        public string sourceId { get; set; }        
        public deviceAndAppManagementAssignmentTarget target { get; set; }

        /// <summary>
        /// Mutates this assignment in place, so callers that need the original should Clone first.
        /// </summary>
        public void Clean(bool materializeOffsets = false)
        {
            // An excluded-group target keeps no settings at all, and returning here also skips
            // both date steps at the end.
            if (target != null && target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup)
            {
                settings = null;
                return;
            }
            // Available clears the deadline fields and uninstall clears the start fields. Required
            // and availableWithoutEnrollment fall through with both sets untouched.
            if (intent == installIntent.available)
            {
                if (settings != null && settings.installTimeSettings != null)
                {                    
                    settings.installTimeSettings.deadlineDateTime = null;
                    settings.installTimeSettings.deadlineDateOffset = null;
                    settings.installTimeSettings.deadlineTimeOffset = null;
                }
            }
            else if (intent == installIntent.uninstall)
            {
                if (settings != null && settings.installTimeSettings != null)
                {
                   settings.installTimeSettings.startDateTime = null;
                    settings.installTimeSettings.startDateOffset = null;
                    settings.installTimeSettings.startTimeOffset = null;
                }
            }
            // Runs before EnsureUtcDates, so any dates that SetToFixeDate writes also pass through
            // that call.
            if (materializeOffsets)
            {
                settings?.installTimeSettings?.SetToFixeDate();
            }
            // The null-conditional chain makes this a no-op when settings or installTimeSettings
            // is null.
            settings?.installTimeSettings?.EnsureUtcDates();
        }

        /// <summary>
        /// Target and settings are copied through their own Clone instead of being shared, while
        /// strings and enums are assigned directly. A null target or null settings stays null in
        /// the copy.
        /// </summary>
        public override MobileAppAssignment Clone()
        {
            MobileAppAssignment ret = new MobileAppAssignment();
            ret.id = this.id;
            ret.intent = this.intent;
            if (this.target != null)
            {
                ret.target = this.target.Clone();
            }
            if (this.settings != null)
            {
                ret.settings = this.settings.Clone();
            }
            ret.source = this.source;
            ret.sourceId = this.sourceId;
            return ret;
        }

        /// <summary>
        /// Fields are checked in order, and the first difference returns false. A null target or
        /// null settings on this side matches only a null on the other; a non-null one defers to
        /// that type's Equals. sourceId is compared ignoring case, and string.Compare treats two
        /// nulls as equal.
        /// </summary>
        public bool Equals(MobileAppAssignment other)
        {
            if(other == null)
            {
                return false;
            }
            if(this.intent != other.intent)
            {
                return false;
            }
            if(this.target == null && other.target != null)
            {
                return false;
            }
            if (this.target != null && !this.target.Equals(other.target))
            {
                return false;
            }
            if (this.settings == null && other.settings != null)
            {
                return false;
            }
            if (this.settings != null && !this.settings.Equals(other.settings))
            {
                return false;
            }
            if(this.source != other.source)
            {
                return false;
            }
            return string.Compare(this.sourceId, other.sourceId, true) == 0;
        }

        /// <summary>
        /// Determines if the two assignments are for the same target group/application
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool IsSameTargetGroup(MobileAppAssignment other)
        {
            if (other == null) return false;
            // AllDevices matches only AllDevices, and AllUsers matches only AllUsers. Any other
            // target type matches when both group ids are equal ignoring case, so a group target
            // never matches an AllUsers target.
            if (this.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices &&
                other.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices)
            {
                return true;
            }
            if (this.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers &&
                other.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers)
            {
                return true;
            }
            if(this.target.TargetType != deviceAndAppManagementAssignmentTarget.GroupType.AllDevices &&
                this.target.TargetType != deviceAndAppManagementAssignmentTarget.GroupType.AllUsers && 
                other.target.TargetType != deviceAndAppManagementAssignmentTarget.GroupType.AllDevices &&
                other.target.TargetType != deviceAndAppManagementAssignmentTarget.GroupType.AllUsers &&
                string.Compare(this.target.groupId, other.target.groupId, true) == 0)
            {
                return true;
            }
            return false;
        }
               
        /// <summary>
        /// Looser than Equals: only intent and the target's group id count, compared ignoring case,
        /// while target type, settings and source are ignored. Two null targets match; one null
        /// target does not.
        /// </summary>
        public bool SameAs(MobileAppAssignment other)
        {
            if(other == null)
            {
                return false ;
            }
            if(this.intent != other.intent)
            {
                return false;
            }
            if(this.target == null && other.target == null)
            {
                return true;
            }
            if(this.target != null && other.target != null)
            {
                if(string.Compare(this.target.groupId, other.target.groupId, true) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        public override string ToString()
        {
            try
            {
                // Trim drops the trailing spaces left when target or settings is absent, so intent
                // required with neither gives "[Intent: required]".
                return string.Format("[Intent: {0}] {1} {2}", this.intent, (this.target != null ? string.Format("[Target: {0}]", this.target) : string.Empty), (this.settings != null ? this.settings.ToString() : string.Empty)).Trim();
            }
            catch (Exception ex)
            {
                // Error is invoked only if a handler is set; either way the method then falls back
                // to the base ToString.
                ModelsLog.Error?.Invoke(ex.Message);
            }
            return base.ToString();
        }
    }
}
