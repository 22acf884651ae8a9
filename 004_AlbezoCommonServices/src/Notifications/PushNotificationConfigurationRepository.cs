/*
 * Returns the push notification configuration, serving it from an in-memory cache when present and
 * otherwise loading it from the database. On a cache miss, Get runs one query, maps each dynamic
 * row into a configuration object, stores the list under a fixed cache key and region, and returns
 * it.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Albezo.CommonServices.Notifications
{
    public class PushNotificationConfigurationRepository : IPushNotificationConfigurationRepository
    {
        /// <summary>
        /// The creator join is INNER, so a row whose CreatedBy has no Resources match is left out;
        /// the updater join is LEFT, so UpdatedByName can be null. A null RequiredFeatures becomes
        /// an empty string so the later Split does not fail.
        /// </summary>
        private const string RetrievalQuery = @"
        SELECT	c.Id,c.Description,c.IsEnabled,c.IsEventBased,c.DaysOfWeek,c.ScheduledTime,
                isNull(c.RequiredFeatures,'') RequiredFeatures,c.CreatedOn,c.CreatedBy,r1.FullName CreatedByName,
                c.UpdatedOn,c.UpdatedBy,r2.FullName UpdatedByName
        FROM	dbo.PushNotificationConfiguration c WITH (NOLOCK)
                INNER JOIN Resources r1 WITH (NOLOCK) ON c.CreatedBy = r1.ResourceId
                LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ON c.UpdatedBy = r2.ResourceId;";

        /// <summary>
        /// Gets the push notification configuration.
        /// </summary>
        public IEnumerable<PushNotificationConfiguration> Get()
        {
            //Get the cached Push Notification configuration
            var cachedData = CommonServices.CPCache.MemCache<List<PushNotificationConfiguration>>.CacheGet(CommonServices.CPCache.CacheKeys.PushNotificationConfiguration,
                                        CommonServices.CPCache.CacheRegion.PushNotificationConfig);

            // Any non-null cached list is returned without querying, including an empty one.
            if (cachedData != null)
                return cachedData;

            using (IDbConnection db = Framework.ConnectionFactory.GetConnection())
            {
                // RequiredFeatures is semicolon-separated with empty entries dropped, e.g. "A;;B;"
                // gives [A, B] and "" gives an empty list. A schedule is built only for rows that
                // are not event-based; event-based rows get a null Schedule.
                cachedData = db.Query(RetrievalQuery).Select(x => new PushNotificationConfiguration()
                {
                    Id = x.Id,
                    Description = x.Description,
                    IsEnabled = x.IsEnabled,
                    IsEventBased = x.IsEventBased,
                    RequiredFeatures = ((string)x.RequiredFeatures).Split(';').Where(y => !string.IsNullOrEmpty(y)).ToList(),
                    Schedule = !x.IsEventBased
                            ? new PushNotificationSchedule()
                            {
                                DaysOfWeek = (DaysOfWeek)x.DaysOfWeek,
                                ScheduledTime = x.ScheduledTime
                            }
                            : null,
                    CreatedOn = x.CreatedOn,
                    UpdatedOn = x.UpdatedOn,
                    CreatedBy = new CommonServices.BO.DataTypes.CPIdentityField<Guid>(x.CreatedBy, x.CreatedByName),
                    UpdatedBy = new CommonServices.BO.DataTypes.CPIdentityField<Guid?>(x.UpdatedBy, x.UpdatedByName)
                }).ToList();
            }

            //Put the cached Push Notification configuration
            CommonServices.CPCache.MemCacheExtension.CachePut(cachedData, CommonServices.CPCache.CacheKeys.PushNotificationConfiguration,
                                CommonServices.CPCache.CacheRegion.PushNotificationConfig);

            // Later calls get this list from the cache until the cache entry is gone.
            return cachedData;
        }
    }
}
