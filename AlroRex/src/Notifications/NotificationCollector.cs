/*
 * Stores notifications in a concurrent bag and answers filtered lists and counts by task kind,
 * result, category and tenant. Add, AddRange and Sort share one lock. Sort and Clear replace the
 * bag with a new instance instead of changing the old one. Most queries filter the bag at call
 * time and copy the matches into a list, and each filtered Count overload counts one of those
 * lists. Overloads that take a tenant pair require both the id and the friendly name to match.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;

namespace AlroRex.Notifications
{
    public class NotificationCollector
    {
        /// <summary>
        /// Not readonly because Clear and Sort swap in a new bag; each query reads whichever
        /// instance is current when it runs.
        /// </summary>
        private ConcurrentBag<Notification> _notifList = new ConcurrentBag<Notification>();
        /// <summary>
        /// Shared by Add, AddRange and Sort, so an item added during Sort's snapshot-and-swap waits
        /// for the new bag instead of going into the discarded one.
        /// </summary>
        private readonly object _syncRoot = new object();

        public bool IsEmpty
        {
            get { return _notifList.IsEmpty; }
        }

        /// <summary>
        /// Network reachability results, for reporting.
        /// </summary>
        public EndpointReachabilityReport NetworkReachability { get; set; }

        public bool ReportNetworkReachabilityWhenHealthy { get; set; }

        public void Add(Notification notification)
        {
            lock (_syncRoot)
                _notifList.Add(notification);
        }

        public void AddRange(IEnumerable<Notification> notifications)
        {
            // The whole incoming sequence is enumerated inside the lock, so a concurrent Sort
            // waits until every item of the batch is in.
            lock (_syncRoot)
                foreach (var notification in notifications)
                    _notifList.Add(notification);
        }

        public void Clear()
        {
            // Lists already returned by GetItems keep their items, because the old bag is dropped
            // rather than emptied.
            _notifList = new ConcurrentBag<Notification>();
        }

        /// <summary>
        /// Counts the number of notifications for given kind and result.
        /// </summary>
        public int Count(TaskKind kind, PublishingResult result)
        {
            return GetItems(kind, result).Count();
        }

        public int Count()
        {
            // Counts the whole bag with no filter, unlike every other overload.
            return _notifList.Count;
        }

        public int Count(IEnumerable<TaskKind> kinds, PublishingResult result)
        {
            return GetItems(kinds, result).Count();
        }

        public int Count(IEnumerable<TaskCategory> categories, PublishingResult result)
        {
            return GetItems(categories, result).Count();
        }

        /// <summary>
        /// Counts the number of notifications for given kind, result and tenant.
        /// </summary>
        public int Count(TaskKind kind, PublishingResult result, KeyValuePair<Guid, string> tenant)
        {
            return GetItems(kind, result, tenant).Count();
        }

        public int Count(IEnumerable<TaskKind> kinds, PublishingResult result, KeyValuePair<Guid, string> tenant)
        {
            return GetItems(kinds, result, tenant).Count();
        }

        public int Count(TaskKind kind)
        {
            return GetItems(kind).Count();
        }

        public int Count(IEnumerable<TaskKind> kinds)
        {
            return GetItems(kinds).Count();
        }

        public IEnumerable<Notification> GetItems()
        {
            // Select captures the bag instance current at this call and copies nothing.
            // Enumerating later reads that instance, so items added to it still appear, but a
            // Clear or Sort made afterwards is not seen.
            return _notifList.Select(n => n);
        }

        public IEnumerable<Notification> GetItems(IEnumerable<TaskKind> kinds, PublishingResult result)
        {
            // An empty kinds sequence matches nothing. Kinds is searched once per notification, so
            // a lazy sequence is re-enumerated each time.
            return _notifList.Where(n => kinds.Contains(n.TaskType) && n.Status == result).ToList();
        }

        public IEnumerable<Notification> GetItems(IEnumerable<TaskCategory> categories, PublishingResult result)
        {
            // A notification matches when at least one category passes its own
            // TestNotificationCategory check. An empty categories sequence matches nothing.
            return _notifList.Where(n => categories.Any(c => n.TestNotificationCategory(c)) && n.Status == result).ToList();
        }

        public IEnumerable<Notification> GetItems(TaskKind kind, PublishingResult result)
        {
            return _notifList.Where(n => n.TaskType == kind && n.Status == result).ToList();
        }

        /// <summary>
        /// Gets items of given kind and key result in the tenant whose friendly name matches the given value.
        /// </summary>
        public IEnumerable<Notification> GetItems(TaskKind kind, PublishingResult result, string tenantName)
        {
            // Matches on friendly name only, so two tenants sharing a name under different ids are
            // both included.
            return _notifList.Where(n => n.TaskType == kind 
                                         && n.Status == result 
                                         && n.TenantFriendlyName == tenantName)
                                          .ToList();
        }

        public IEnumerable<Notification> GetItems(TaskKind kind, PublishingResult result, KeyValuePair<Guid, string> tenant)
        {
            // Both the pair's Key (id) and Value (name) must match. For example, with the pair
            // (G1, "North"), a notification for (G2, "North") is excluded, and so is one for (G1,
            // "North2").
            return _notifList.Where(n => n.TaskType == kind 
                                         && n.Status == result 
                                         && n.TenantFriendlyName == tenant.Value 
                                         && n.TenantId == tenant.Key)
                                          .ToList();
        }

        public IEnumerable<Notification> GetItems(TaskKind kind, KeyValuePair<Guid, string> tenant)
        {
            return _notifList.Where(n => n.TaskType == kind 
                                         && n.TenantFriendlyName == tenant.Value 
                                         && n.TenantId == tenant.Key)
                                          .ToList();
        }

        public IEnumerable<Notification> GetItems(TaskKind kind)
        {
            return _notifList.Where(n => n.TaskType == kind).ToList();
        }

        public IEnumerable<Notification> GetItems(IEnumerable<TaskKind> kinds)
        {
            return _notifList.Where(n => kinds.Contains(n.TaskType)).ToList();
        }

        /// <summary>
        /// Get unique list of tenants present on the notification collector.
        /// </summary>
        public Dictionary<Guid, string> GetTenants()
        {
            var tenants = new Dictionary<Guid, string>();
            // Ordering by friendly name before the first-seen check means, for one id seen under
            // the names "B" and "A", the entry kept is "A".
            foreach (var notification in _notifList.OrderBy(t => t.TenantFriendlyName))
            {
                if (!tenants.ContainsKey(notification.TenantId))
                    tenants.Add(notification.TenantId, notification.TenantFriendlyName);
            }
            return tenants;
        }

        public IEnumerable<Notification> GetWarningItems(TaskKind kind, string title)
        {
            // Only Warning results match, and titles compare case-insensitively; a
            // notification with a null Title throws here.
            return _notifList.Where(n => n.TaskType == kind && n.Status == PublishingResult.Warning && n.Title.Equals(title, StringComparison.OrdinalIgnoreCase))
                                          .ToList();
        }

        public void Sort()
        {
            lock (_syncRoot)
            {
                // A snapshot is taken, sorted with Notification's own comparison, reversed, and
                // used to fill a fresh bag that replaces the field. All of this happens under the
                // lock shared with Add.
                var sortedNotifications = _notifList.ToList();
                sortedNotifications.Sort();
                _notifList = new ConcurrentBag<Notification>(sortedNotifications.AsEnumerable().Reverse());
            }
        }

        private IEnumerable<Notification> GetItems(IEnumerable<TaskKind> kinds, PublishingResult result, KeyValuePair<Guid, string> tenant)
        {
            // Private helper behind the Count overload that takes several kinds, a result and a
            // tenant.
            return _notifList.Where(n => kinds.Contains(n.TaskType)
                                         && n.Status == result
                                         && n.TenantFriendlyName == tenant.Value 
                                         && n.TenantId == tenant.Key)
                                          .ToList();
        }
    }
}
