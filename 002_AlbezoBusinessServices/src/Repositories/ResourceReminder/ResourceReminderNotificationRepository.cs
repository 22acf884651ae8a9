/*
 * Keeps per-resource reminder counts in a cache, one region per ResourceReminderNotificationTypes
 * value named PullNotification:<type>, keyed by the resource id in Guid "D" form. AddOrUpdate
 * first reads that region's existing entries for the incoming resources and merges them, so an
 * unchanged count keeps its earlier DiscoveredOn. It then clears the region and writes the merged
 * set in one transaction. Get gathers a resource's entries from every region in one batch and tags
 * each with the type parsed from its key. The Delete overloads remove a resource's entry from one
 * region or from all of them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.WebEntities;
using Albezo.BusinessServices.WebEntities.ResourceReminder;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Notifications;

using Albezo.CommonServices.Enumerations;
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    public class ResourceReminderNotificationRepository : IResourceReminderNotificationRepository
    {
        private const string ReminderNotificationNamespace = "PullNotification";
        private readonly IMemCacheBatch _memCacheBatch;
        private readonly IMemCacheTransaction _memCacheTransaction;

        public ResourceReminderNotificationRepository(IMemCacheTransaction memCacheTransaction, IMemCacheBatch memCacheBatch)
        {
            _memCacheTransaction = memCacheTransaction ?? throw new ArgumentNullException(nameof(memCacheTransaction));
            _memCacheBatch = memCacheBatch ?? throw new ArgumentNullException(nameof(memCacheBatch));
        }

        /// <summary>
        /// Null input or an undefined enum value returns without touching the cache. Otherwise the
        /// region is rebuilt: an empty list still runs the transaction, which removes the region
        /// and writes nothing, and any resource missing from a non-empty list loses its entry. The
        /// merge reads the cache before the transaction is created, so it sees the entries as they
        /// were before this call.
        /// </summary>
        public void AddOrUpdate(IEnumerable<ResourceReminderNotificationDTO> resourceReminderNotifications, ResourceReminderNotificationTypes reminderType)
        {
            if (resourceReminderNotifications == null) return;
            if (!Enum.IsDefined(typeof(ResourceReminderNotificationTypes), reminderType)) return;

            var regionName = GetRegionName(reminderType);

            var newNotificationsToPost = !resourceReminderNotifications.Any()
                ? new List<ResourceReminderNotificationDTO>()
                : MergeNotifications(resourceReminderNotifications, reminderType);

            _memCacheTransaction.CreateTransaction();

            // The region removal is queued before the put, so the region ends up holding exactly
            // the new set.
            _memCacheTransaction.AddCacheRemoveRegionToTransaction(regionName);
            if (newNotificationsToPost.Any())
            {
                // Keys use the hyphenated "D" format, the same as Get and both Delete overloads,
                // so reads and deletes find these entries.
                var kvpToAdd = newNotificationsToPost.Select(r => new KeyValuePair<string, PullNotificationDTO>(r.ResourceId.ToString("D"), new PullNotificationDTO
                {
                    Priority = r.Priority,
                    Data = r.Data,
                    TotalRecords = r.TotalRecords,
                    DiscoveredOn = r.DiscoveredOn
                })).ToList();

                _memCacheTransaction.AddPutToTransaction
                (
                    kvpToAdd,
                    regionName
                );
            }

            _memCacheTransaction.Execute();
        }

        /// <summary>
        /// Removes only this type's entry for the resource, calling MemCache directly instead of
        /// going through the transaction or batch objects; undefined types are ignored.
        /// </summary>
        public void Delete(Guid resourceId, ResourceReminderNotificationTypes reminderType)
        {
            if (!Enum.IsDefined(typeof(ResourceReminderNotificationTypes), reminderType)) return;

            var regionName = GetRegionName(reminderType);
            MemCache.CacheRemove(resourceId.ToString("D"), regionName, true);
        }

        public void Delete(Guid resourceId)
        {
            var key = resourceId.ToString("D");

            _memCacheBatch.CreateBatch();
            // Enum.GetNames yields each defined type name. The string overload of GetRegionName
            // builds the same region names AddOrUpdate writes, because an enum's ToString returns
            // its name for a defined value.
            Enum.GetNames(typeof(ResourceReminderNotificationTypes))
                .ToList()
                .ForEach(r => _memCacheBatch.AddDeleteToBatch(key, GetRegionName(r)));

            _memCacheBatch.Execute<PullNotificationDTO>(key);
        }

        /// <summary>
        /// Queues one read per type region for the resource and runs them as a batch. Results are
        /// turned into notifications in parallel, which is why a ConcurrentBag collects them; the
        /// order of Notifications is therefore not fixed.
        /// </summary>
        public ResourceReminderNotifications Get(Guid resourceId)
        {
            var notificationList = new ResourceReminderNotifications();
            var key = resourceId.ToString("D");
            var notifications = new ConcurrentBag<ResourceReminderNotification>();

            _memCacheBatch.CreateBatch();
            Enum.GetNames(typeof(ResourceReminderNotificationTypes))
                .ToList()
                .ForEach(r => _memCacheBatch.AddGetToBatch(key, GetRegionName(r)));

            _memCacheBatch
                .Execute<PullNotificationDTO>(key)
                .AsParallel()
                .ForAll(n =>
                {
                    // The notification type is taken from the second ':'-separated part of each
                    // returned key. Keys with fewer than two parts, or whose second part does not
                    // parse as a ResourceReminderNotificationTypes name, are skipped silently.
                    var notificationTypes = n.Key.Split(':').ToArray().Select(r => r.Trim()).ToArray();

                    if (notificationTypes == null || notificationTypes.Count() <= 1) return;

                    if (!Enum.TryParse(notificationTypes[1], out ResourceReminderNotificationTypes parsedNotificationType)) return;

                    notifications.Add(new ResourceReminderNotification
                    {
                        NotificationType = parsedNotificationType,
                        Priority = n.Value.Priority,
                        Data = n.Value.Data,
                        TotalRecords = n.Value.TotalRecords,
                        DiscoveredOn = n.Value.DiscoveredOn
                    });
                });

            notificationList.Notifications = notifications;
            return notificationList;
        }

        /// <summary>
        /// Bulk-reads cached entries for the given staff ids in one type's region, dropping ids
        /// with no entry. They are read in the format AddOrUpdate's transaction writes them in.
        /// </summary>
        private IEnumerable<ResourceReminderNotificationDTO> Get(ResourceReminderNotificationTypes notificationType,
            IEnumerable<Guid> resources)
        {
            var notificationList = MemCache<PullNotificationDTO>.CacheBulkGet
            (
                resources.Select(r => r.ToString("D")).ToList(),
                GetRegionName(notificationType),
                cacheSerializer: CacheSerializer.NewtonSoft
            ).Where(n => n.Value != null);

            return notificationList.Any()
                ? notificationList.Select(n => new ResourceReminderNotificationDTO
                {
                    ResourceId = new Guid(n.Key),
                    Priority = n.Value.Priority,
                    Data = n.Value.Data,
                    TotalRecords = n.Value.TotalRecords,
                    DiscoveredOn = n.Value.DiscoveredOn
                }).ToList()
                : new List<ResourceReminderNotificationDTO>();
        }

        /// <summary>
        /// Both overloads produce PullNotification:&lt;type&gt;; all reads, writes and deletes go
        /// through them so they address the same regions.
        /// </summary>
        private string GetRegionName(ResourceReminderNotificationTypes reminderType)
        {
            return $"{ReminderNotificationNamespace}:{reminderType.ToString()}";
        }

        private string GetRegionName(string reminderType)
        {
            return $"{ReminderNotificationNamespace}:{reminderType}";
        }

        /// <summary>
        /// Merges incoming counts with cached ones so DiscoveredOn marks when the current count was
        /// first seen. GetHashCode mixes TotalRecords into the hash, so Except and Union in
        /// practice match two entries only when ResourceId and TotalRecords both agree. Example:
        /// incoming A with 5 and B with 2, and the cache holds A with 5 found at t1. Except leaves
        /// B, the join yields A carrying t1, and the result is B plus A(5, t1). If A arrives with
        /// 6, Except keeps it with its new DiscoveredOn and Union drops the joined copy.
        /// </summary>
        private IEnumerable<ResourceReminderNotificationDTO> MergeNotifications(
            IEnumerable<ResourceReminderNotificationDTO> resourceReminderNotifications,
            ResourceReminderNotificationTypes reminderType)
        {
            var notificationComparer = new ResourceReminderNotificationEqualityComparer();
            var listResourceIds = resourceReminderNotifications.Select(n => n.ResourceId).ToList();

            var cachedResourceReminders = listResourceIds.Any()
                ? Get(reminderType, listResourceIds)
                : new List<ResourceReminderNotificationDTO>();
            var diffNotifications =
                resourceReminderNotifications.Except(cachedResourceReminders, notificationComparer);

            var joinedList = resourceReminderNotifications
                .Join(
                    cachedResourceReminders,
                    n => n.ResourceId,
                    e => e.ResourceId,
                    (n, e) => new ResourceReminderNotificationDTO
                    {
                        ResourceId = n.ResourceId,
                        Priority = n.Priority,
                        Data = n.Data,
                        TotalRecords = n.TotalRecords,
                        DiscoveredOn = n.TotalRecords != e.TotalRecords ? n.DiscoveredOn : e.DiscoveredOn
                    }
                )
                .ToList();

            return diffNotifications.Union(joinedList, notificationComparer);
        }

        private class ResourceReminderNotificationEqualityComparer : IEqualityComparer<ResourceReminderNotificationDTO>
        {
            public bool Equals(ResourceReminderNotificationDTO x, ResourceReminderNotificationDTO y)
            {
                return x.ResourceId.Equals(y.ResourceId);
            }

            public int GetHashCode(ResourceReminderNotificationDTO notification)
            {
                return (notification.TotalRecords.GetHashCode() ^ notification.ResourceId.GetHashCode())
                    .GetHashCode();
            }
        }
    }
}
