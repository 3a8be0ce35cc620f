/*
 * Returns the last notification, in enumeration order, whose UpdateId equals the package Guid and
 * whose category is ConfigMgr application; null input or an empty Guid returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PelbeFen;

namespace AlroRex.Reporting
{
    public static class ConfigMgrNotificationIdentity
    {
        public static AlroRex.Notifications.Notification FindLatest(IEnumerable<AlroRex.Notifications.Notification> notifications, Guid packageId)
        {
            if (notifications == null || packageId == Guid.Empty)
            {
                return null;
            }

            // LastOrDefault keeps input order, so "latest" means last enumerated, not newest
            // WhenHappened; no match yields null.
            return notifications.Where(notification => notification != null
                && notification.UpdateId == packageId
                && notification.TestNotificationCategory(Enums.TaskCategory.ConfigMgrApp))
                .LastOrDefault();
        }
    }
}
