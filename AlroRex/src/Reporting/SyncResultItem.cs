/*
 * Converts a Notification into a storable per-package result row, and converts such a row back.
 * FromNotification derives a Target label from the notification's category and a coarse Action
 * label from the task kind name, replaces null strings with empty ones and normalizes the
 * timestamp to UTC. ToNotification parses the stored enum names back and restores local time. The
 * two directions are not symmetric: WsusUpdateId is kept only for WSUS rows, and IsLocalContent
 * and IntuneAssignments are not written back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Notifications;
using PelbeFen;

namespace AlroRex.Reporting
{
    /// <summary>
    /// One package-level result of a sync run.
    /// Built from a <see cref="Notification"/>; <see cref="ToNotification"/> rebuilds
    /// an equivalent one.
    /// </summary>
    public sealed class SyncResultItem
    {
        /// <summary>
        /// Each instance gets a fresh Guid, including rows built by FromNotification, which never
        /// sets it.
        /// </summary>
        public Guid Id { get; set; } = Guid.NewGuid();
        /// <summary>
        /// FromNotification leaves this as Guid.Empty for the caller to link the row to its run.
        /// </summary>
        public Guid SyncResultId { get; set; }

        /// <summary>When the notification happened (UTC).</summary>
        public DateTime TimestampUtc { get; set; }

        /// <summary>
        /// Holds "WSUS", "ConfigMgr", "Intune" or "Other", as chosen by GetTarget.
        /// </summary>
        public string Target { get; set; } = string.Empty;
        /// <summary>
        /// Coarse label from GetAction; TaskKind keeps the full enum name.
        /// </summary>
        public string Action { get; set; } = string.Empty;
        public string TaskKind { get; set; } = string.Empty;
        public string Status { get; set; } = string.Empty;
        /// <summary>
        /// Empty for successful rows; otherwise the name of the notification's cause value.
        /// </summary>
        public string Cause { get; set; } = string.Empty;
        public string ErrorMessage { get; set; } = string.Empty;

        public string ProductName { get; set; } = string.Empty;
        public string Title { get; set; } = string.Empty;
        public Guid? ProductId { get; set; }
        public string Vendor { get; set; } = string.Empty;
        public string Version { get; set; } = string.Empty;
        public string Classification { get; set; } = string.Empty;
        public string Severity { get; set; } = string.Empty;
        public List<string> CveIds { get; set; } = new List<string>();
        public string MoreInfoUrl { get; set; } = string.Empty;

        public long Size { get; set; }
        public bool IsLocalContent { get; set; }

        public Guid? TenantId { get; set; }
        public string TenantName { get; set; } = string.Empty;

        /// <summary>WSUS update Guid. Null for other targets.</summary>
        public Guid? WsusUpdateId { get; set; }

        /// <summary>Intune Win32 app Id.</summary>
        public string IntuneAppId { get; set; } = string.Empty;

        public string ConfigMgrPackageId { get; set; } = string.Empty;
        public string ConfigMgrModelName { get; set; } = string.Empty;
        public List<string> IntuneAssignments { get; set; } = new List<string>();

        public static SyncResultItem FromNotification(Notification notification)
        {
            if (notification == null)
            {
                throw new ArgumentNullException(nameof(notification));
            }

            // Computed once because it also gates WsusUpdateId: UpdateId is kept only when the
            // target is WSUS and the Guid is non-empty.
            var target = GetTarget(notification);

            // A Local or Unspecified WhenHappened is converted with ToUniversalTime, which treats
            // Unspecified as local. Null strings become empty. CVE ids drop blank entries and
            // case-insensitive duplicates, so "CVE-1", "cve-1" and "" become just "CVE-1".
            // TenantId Guid.Empty becomes null. Each Intune assignment is flattened to text shaped
            // like "Intent: Group (Mode, Source)".
            return new SyncResultItem
            {
                TimestampUtc = (notification.WhenHappened.Kind != DateTimeKind.Utc ? notification.WhenHappened.ToUniversalTime() : notification.WhenHappened),
                Target = target,
                Action = GetAction(notification.TaskType),
                TaskKind = notification.TaskType.ToString(),
                Status = notification.Status.ToString(),
                Cause = notification.Status == Enums.PublishingResult.Success ? string.Empty : notification.Cause.ToString(),
                ErrorMessage = notification.ErrorMessage ?? string.Empty,
                ProductName = notification.Product ?? string.Empty,
                Title = notification.Title ?? string.Empty,
                ProductId = notification.ProductId,
                Vendor = notification.Vendor ?? string.Empty,
                Version = notification.Version ?? string.Empty,
                Classification = notification.Classification ?? string.Empty,
                Severity = notification.Severity ?? string.Empty,
                CveIds = notification.CVEids?.Where(id => !string.IsNullOrWhiteSpace(id)).Distinct(StringComparer.OrdinalIgnoreCase).ToList() ?? new List<string>(),
                MoreInfoUrl = notification.MoreInfoURL ?? string.Empty,
                Size = notification.Size,
                IsLocalContent = notification.IsLocalContent,
                TenantId = notification.TenantId != Guid.Empty ? notification.TenantId : (Guid?)null,
                TenantName = notification.TenantFriendlyName ?? string.Empty,
                WsusUpdateId = (target == "WSUS" && notification.UpdateId != Guid.Empty) ? notification.UpdateId : (Guid?)null,
                IntuneAppId = notification.Win32AppId ?? string.Empty,
                ConfigMgrPackageId = notification.ConfigMgrPackageId ?? string.Empty,
                ConfigMgrModelName = notification.ConfigMgrModelName ?? string.Empty,
                IntuneAssignments = notification.IntuneAssignments?.Select(a => $"{a.Intent}: {a.GroupName} ({a.Mode}, {a.Source})").ToList() ?? new List<string>()
            };
        }

        /// <summary>Rebuilds a Notification from this row.</summary>
        public Notification ToNotification()
        {
            // A TaskKind or Status that fails the case-insensitive parse leaves the enum default
            // rather than throwing.
            Enum.TryParse(TaskKind, true, out Enums.TaskKind taskKind);
            Enum.TryParse(Status, true, out Enums.PublishingResult status);
            var cause = Enums.Causes.Success;
            // Cause is stored empty for successes, so empty maps back to Success rather than the
            // enum default.
            if (!string.IsNullOrEmpty(Cause))
            {
                // An unparseable non-empty Cause yields the enum default, not Success.
                Enum.TryParse(Cause, true, out cause);
            }

            // WhenHappened is tagged UTC and then converted to local time, reversing
            // FromNotification; a null WsusUpdateId or TenantId becomes Guid.Empty.
            var notification = new Notification(taskKind, Title ?? string.Empty, status, cause, ErrorMessage ?? string.Empty)
            {
                Product = ProductName ?? string.Empty,
                ProductId = ProductId,
                Vendor = Vendor ?? string.Empty,
                Version = Version ?? string.Empty,
                Classification = Classification ?? string.Empty,
                Severity = Severity ?? string.Empty,
                Size = Size,
                TenantId = TenantId ?? Guid.Empty,
                TenantFriendlyName = TenantName ?? string.Empty,
                UpdateId = WsusUpdateId ?? Guid.Empty,
                Win32AppId = IntuneAppId ?? string.Empty,
                ConfigMgrPackageId = ConfigMgrPackageId ?? string.Empty,
                ConfigMgrModelName = ConfigMgrModelName ?? string.Empty,
                WhenHappened = DateTime.SpecifyKind(TimestampUtc, DateTimeKind.Utc).ToLocalTime()
            };

            // Assigned only when non-empty, so otherwise the notification keeps its own
            // MoreInfoURL value.
            if (!string.IsNullOrEmpty(MoreInfoUrl))
            {
                notification.MoreInfoURL = MoreInfoUrl;
            }

            if (CveIds != null)
            {
                // Appended to the CVEids list the new notification already holds.
                notification.CVEids.AddRange(CveIds);
            }

            return notification;
        }

        /// <summary>
        /// Tests run in order, so a notification in several categories gets the first match: WSUS,
        /// then ConfigMgr, then Intune.
        /// </summary>
        private static string GetTarget(Notification notification)
        {
            if (notification.TestNotificationCategory(Enums.TaskCategory.WsusUpdate))
            {
                return "WSUS";
            }

            if (notification.TestNotificationCategory(Enums.TaskCategory.ConfigMgrApp))
            {
                return "ConfigMgr";
            }

            // Intune application and update notifications are reported under the Intune target.
            if (notification.TestNotificationCategory(Enums.TaskCategory.IntuneApp) || notification.TestNotificationCategory(Enums.TaskCategory.IntuneUpdate))
            {
                return "Intune";
            }

            return "Other";
        }

        /// <summary>
        /// Matches parts of the enum name in a fixed order, and the first hit wins; a name
        /// containing "UpdateWith" and ending in "Revision" gives "Updated". A name matching none
        /// of the tests is returned unchanged, so new task kinds still produce a label.
        /// </summary>
        private static string GetAction(Enums.TaskKind taskKind)
        {
            var kind = taskKind.ToString();
            // These Contains, StartsWith and EndsWith checks are case-sensitive.
            if (kind.Contains("Creation") || kind.Contains("FullPublication") || kind.Contains("MetaPublication"))
            {
                return "Published";
            }

            if (kind.Contains("UpdateWith"))
            {
                return "Updated";
            }

            if (kind.EndsWith("Revision"))
            {
                return "Revised";
            }

            if (kind.EndsWith("Expiration"))
            {
                return "Expired";
            }

            if (kind.StartsWith("AutoEnrolled"))
            {
                return "AutoEnrolled";
            }

            if (kind.EndsWith("Paused"))
            {
                return "Paused";
            }

            if (kind.EndsWith("Delayed"))
            {
                return "Delayed";
            }

            return kind;
        }
    }
}
