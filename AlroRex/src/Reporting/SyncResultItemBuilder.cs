using System.Collections.Generic;
using System.Linq;
using AlroRex.Notifications;
using PelbeFen;

namespace AlroRex.Reporting
{
    /// <summary>
    /// Shapes sync notifications into result rows: uncategorized notifications are skipped,
    /// the rest are ordered by time and optionally capped.
    /// </summary>
    public static class SyncResultItemBuilder
    {
        public static List<SyncResultItem> Build(IEnumerable<Notification> notifications, int? cap = null)
        {
            // A null source or a cap of zero or less yields an empty list, never an exception.
            if (notifications == null || (cap.HasValue && cap.Value <= 0))
            {
                return new List<SyncResultItem>();
            }

            // OrderBy is stable, so notifications with equal times keep their input order.
            IEnumerable<Notification> ordered = notifications
                .Where(notification => notification != null && !notification.TestNotificationCategory(Enums.TaskCategory.Other))
                .OrderBy(notification => notification.WhenHappened);

            // The cap keeps the oldest entries, since it is applied after ordering by time.
            IEnumerable<Notification> selected = cap.HasValue ? ordered.Take(cap.Value) : ordered;

            return selected.Select(SyncResultItem.FromNotification).ToList();
        }
    }
}
