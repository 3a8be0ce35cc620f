/*
 * Holds one deployment's settings as a flat record: the application and collection it targets, its
 * identifiers, timing, and notification, reboot and alert options. Every member is a nullable
 * value or a nullable string, so an unset field stays null instead of taking false or zero, and
 * callers can tell an absent value from a real one.
 */
#nullable enable
using System;

namespace TordeNia.ConfigMgr {
    public class CMDeploymentInfo {
        public string? ApplicationName { get; set; }
        public bool? ApplyToSubTargets { get; set; }
        public int? AppModelID { get; set; }
        public string? AssignedCI_UniqueID { get; set; }
        public int? AssignmentAction { get; set; }
        public string? AssignmentDescription { get; set; }
        public int? AssignmentID { get; set; }
        public string? AssignmentName { get; set; }
        public string? AssignmentUniqueID { get; set; }
        /// <summary>
        /// Spelled AssignmenType; renaming it changes the public member name that callers refer to.
        /// </summary>
        public int? AssignmenType { get; set; }
        public string? CollectionName { get; set; }
        public bool? ContainsExpiredUpdates { get; set; }
        /// <summary>
        /// CreationTime, LastModificationTime and StartTime are nullable DateTime values;
        /// UseGMTTimes is a separate flag, and nothing here converts between time zones.
        /// </summary>
        public DateTime? CreationTime { get; set; }
        public int? DesiredConfigType { get; set; }
        public bool? DisableMomAlerts { get; set; }
        public int? DPLocality { get; set; }
        public bool? Enabled { get; set; }
        public DateTime? LastModificationTime { get; set; }
        public string? LastModifiedBy { get; set; }
        public int? LocaleID { get; set; }
        public bool? LogComplianceToWinEvent { get; set; }
        public bool? NotifyUser { get; set; }
        public int? OfferFlags { get; set; }
        public int? OfferTypeID { get; set; }
        public bool? OverrideServiceWindows { get; set; }
        public bool? PersistOnWriteFilterDevices { get; set; }
        public int? Priority { get; set; }
        public bool? RaiseMomAlertsOnFailure { get; set; }
        public bool? RebootOutsideOfServiceWindows { get; set; }
        public bool? RequireApproval { get; set; }
        public bool? SendDetailedNonComplianceStatus { get; set; }
        public bool? SoftDeadlineEnabled { get; set; }
        public string? SourceSite { get; set; }
        public DateTime? StartTime { get; set; }
        public int? StateMessagePriority { get; set; }
        /// <summary>
        /// SuppressReboot is an int, unlike the bool reboot options around it.
        /// </summary>
        public int? SuppressReboot { get; set; }
        public string? TargetCollectionID { get; set; }
        public bool? UpdateSupersedence { get; set; }
        public bool? UseGMTTimes { get; set; }
        public bool? UserUIExperience { get; set; }
        public bool? WoLEnabled { get; set; }
    }
}
