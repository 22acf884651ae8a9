/*
 * Holds the billing rates of one engagement and loads them through a stored procedure that returns
 * two result sets: the rates themselves, then history rows that are attached to their matching
 * rates. Lookups try the in-memory list first, then a per-rate cache entry, and finally refetch
 * the whole engagement, putting each fetched rate into the cache. The cache-backed list accessor
 * stores an empty list on a miss, so the caller must fill it. Saving goes through the child update
 * of the base list, and an extension method reports broken rules.
 */
using System;
using Csla;
using Csla.Core;
using Albezo.CommonServices.DbCache;
using System.Linq;
using System.Threading.Tasks;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla.Data;
using Albezo.BusinessServices.Timesheet;
using System.Data;
using Albezo.BusinessServices.Project;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable()]
    public class BillingRateEntityList : CPBusinessListBase<BillingRateEntityList, BillingRateEntity>
    {
        public BillingRateEntityList()
        {

        }

        public static BillingRateEntityList GetListFromCache(Guid UserId, Guid EngagementId)
        {
            // On a miss the list is not fetched; a new empty list is cached under the same user,
            // engagement and key, so later calls return that same empty instance.
            BillingRateEntityList list = DbCache<BillingRateEntityList>.CacheGet(UserId, EngagementId, CacheKeys.BillingRateEntityList);
            if (list == null)
            {
                list = new BillingRateEntityList();
                list.CachePut(UserId, EngagementId, CacheKeys.BillingRateEntityList);
            }

            return list;
        }

        /// <summary>
        /// Looks in this list, then in the per-rate cache, then in a fresh database fetch. Only an
        /// item found in the per-rate cache is added here, and only when AddMissingItemToList is
        /// true.
        /// </summary>
        public BillingRateEntity GetBillingRateFromListOrCache(Guid UserId, Guid EngagementId, Guid BillingRateId, bool AddMissingItemToList = false)
        {
            var returnValue = FindBillingRateItem(BillingRateId);

            if (returnValue == null)
            {
                returnValue = DbCache<BillingRateEntity>.CacheGet(UserId, EngagementId, CacheKeys.BillingRateEntity + BillingRateId);

                if (returnValue == null)
                {
                    // The whole engagement is reloaded, and the result is null if the id is not
                    // among its rates.
                    var billingRates = GetBillingRates(EngagementId);
                    returnValue = billingRates.FindBillingRateItem(BillingRateId);

                    // Every fetched rate is cached under the entity key plus its own id, using at
                    // most two threads, so later lookups of sibling rates hit the cache.
                    var options = new ParallelOptions() { MaxDegreeOfParallelism = 2 };
                    Parallel.ForEach(billingRates, options, (obillingRate) =>
                    {
                        obillingRate.CachePut(UserId, EngagementId, CacheKeys.BillingRateEntity + obillingRate.BillingRateId);
                    });
                }
                else if (AddMissingItemToList)
                {
                    Add(returnValue);
                }
            }

            return returnValue;
        }

        public static BillingRateEntityList GetBillingRates(Guid engagementId)
        {
            return DataPortal.Fetch<BillingRateEntityList>(new SingleCriteria<BillingRateEntityList, Guid>(engagementId));
        }

        /// <summary>
        /// Linear scan returning the first rate with the id, or null when none matches.
        /// </summary>
        public BillingRateEntity FindBillingRateItem(Guid id)
        {
            foreach (BillingRateEntity billRateEntity in this)
            {
                if (billRateEntity.BillingRateId.Equals(id))
                {
                    return billRateEntity;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns null both when no rate matches and when the matching rate has no history list.
        /// </summary>
        public BillingRateHistoryEntityList FindBillingRateHistoryList(Guid billingRateId)
        {
            foreach (BillingRateEntity billRateEntity in this)
            {
                if (billRateEntity.BillingRateId.Equals(billingRateId))
                {
                    return billRateEntity.BillingRateHistory;
                }
            }
            return null;
        }

        /// <summary>
        /// Keeps only rates whose ids appear in lstEntityIds, and an empty id list clears
        /// everything. Walking from the end means RemoveAt never shifts an unvisited item; for
        /// rates A, B, C and ids {B}, C and then A are removed.
        /// </summary>
        public void RemoveItems(MobileList<Guid> lstEntityIds)
        {
            for (int index = Items.Count; index > 0; index--)
            {
                if (lstEntityIds.Count > 0)
                {
                    if (!lstEntityIds.Contains(Items[index - 1].BillingRateId))
                    {
                        RemoveAt(index - 1);
                    }
                }
                else
                {
                    RemoveAt(index - 1);
                }
            }
        }

        public BillingRateEntity NewItem(Guid customerId, Guid engagementId, Guid BillingRateId)
        {
            // List-changed events are suspended so the add does not notify listeners before the
            // new child is returned.
            RaiseListChangedEvents = false;
            BillingRateEntity billRateEntity = DataPortal.CreateChild<BillingRateEntity>(new BillingRateEntity.CriteriaNewBillingRate(customerId, engagementId, BillingRateId));
            Add(billRateEntity);
            RaiseListChangedEvents = true;
            return billRateEntity;
        }

        #region Data Access

        protected void DataPortal_Fetch(SingleCriteria<BillingRateEntityList, Guid> criteria)
        {
            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetEngagementBillingRates"))
            {
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, criteria.Value);

                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (dataReader.Read())
                    {
                        Add(BillingRateEntity.GetItem(dataReader));
                    }

                    // The second result set holds history rows, and consecutive rows with the same
                    // BillingRateID are grouped under one rate.
                    dataReader.NextResult();
                    BillingRateEntity currentItem = null;
                    // Starting from Guid.Empty makes the first history row trigger a lookup.
                    Guid previousId = Guid.Empty;

                    while (dataReader.Read())
                    {
                        // The rate is looked up only when the id changes, which relies on rows for
                        // each rate arriving together.
                        if (!previousId.Equals(dataReader.GetGuid("BillingRateID")))
                        {
                            previousId = dataReader.GetGuid("BillingRateID");
                            currentItem = FindBillingRateItem(previousId);
                            // A history list is created only once per rate and is appended to
                            // afterwards.
                            if (currentItem.BillingRateHistory == null)
                            {
                                currentItem.BillingRateHistory = BillingRateHistoryEntityList.NewList();
                            }
                        }

                        currentItem.BillingRateHistory.RaiseListChangedEvents = false;
                        currentItem.BillingRateHistory.Add(BillingRateHistoryEntity.GetItem(dataReader));
                        currentItem.BillingRateHistory.RaiseListChangedEvents = true;
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Saving the root list is delegated to the child update of the base list.
        /// </summary>
        protected override void DataPortal_Update()
        {
            Child_Update();
        }

        #endregion
    }

    public static class BillingRateEntityListUtility
    {
        /// <summary>
        /// Returns the message for the first rate that has broken rules only, and an empty string
        /// for a null list or when no rate breaks a rule.
        /// </summary>
        public static string RenderBrokenRulesMessages(this BillingRateEntityList entityRef)
        {
            if (entityRef != null)
            {
                foreach (BillingRateEntity entity in entityRef)
                {
                    Csla.Rules.BrokenRulesCollection brokenRulesCollection = entity.GetAllBrokenRules();
                    if (brokenRulesCollection.Count > 0)
                    {
                        return Albezo.CommonServices.BO.Rules.CPBusinessRule.GetBrokenRulesMessage(brokenRulesCollection, false);
                    }
                }
            }

            return string.Empty;
        }
    }
}
