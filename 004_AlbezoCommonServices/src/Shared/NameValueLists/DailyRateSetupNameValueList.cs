/*
 * Loads the daily rate setup rows for one billing office as a read-only list keyed by row id, each
 * value holding a from time, to time and fraction of day. GetDailyRateSetup checks a global memory
 * cache first and only fetches on a miss. The fetch fills the list in FromTime order with change
 * events off, then locks it.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class DailyRateSetupNameValueList : Albezo.CommonServices.BO.CPNameValueListBase<Guid, DailyRateSetupNameValueList.DailyRateSetupResult>
    {
        public static DailyRateSetupNameValueList GetDailyRateSetup(Guid billingOfficeId)
        {

            // The cache key is the fixed prefix followed by the Guid text, so each billing office
            // gets its own entry.
            var xResult = MemCache<DailyRateSetupNameValueList>.CacheGet(CacheKeys.DailyRateSetupNameValueList + billingOfficeId.ToString(), CacheRegion.Global, false, CacheSerializer.Default);
            if (xResult == null)
            {
                // On a miss the data portal runs DataPortal_Fetch with the office id, and the
                // result is cached so later calls skip the database.
                xResult = DataPortal.Fetch<DailyRateSetupNameValueList>(new SingleCriteria<DailyRateSetupNameValueList, Guid>(billingOfficeId));
                xResult.CachePut(CacheKeys.DailyRateSetupNameValueList + billingOfficeId.ToString(), CacheRegion.Global, null, false, false, CacheSerializer.Default);
            }
            return xResult;
        }

        protected void DataPortal_Fetch(SingleCriteria<DailyRateSetupNameValueList, Guid> criteria)
        {
            // Change events are switched off and the read-only lock lifted so Add can fill the
            // list; both are restored at the end.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var dab = CPUtilities.CreateDatabase();
            // Sorting by FromTime makes list order follow the start of each time band.
            const string query = "SELECT * FROM DailyRateSetup WITH (NOLOCK) WHERE BillingOfficeId = @BillingOfficeId ORDER BY FromTime";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dab, query))
            {
                dab.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.Value);

                using (var dr = dab.ExecuteReader(cmd))
                {
                    using (var sdr = new CPSafeDataReader(dr))
                    {
                        while (sdr.Read())
                        {
                            // DailyRateID becomes the pair's key and the three decimal columns its
                            // value.
                            this.Add(new NameValuePair(sdr.GetGuid("DailyRateID"),
                                new DailyRateSetupResult(sdr.GetDecimal("FromTime"),
                                    sdr.GetDecimal("ToTime"),
                                    sdr.GetDecimal("FractionOfDay"))));
                        }
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Custom result.
        /// 
        /// </summary>
        [Serializable]
        public class DailyRateSetupResult
        {
            public decimal FractionOfDay { get; set; }

            public decimal FromTime { get; set; }

            public decimal ToTime { get; set; }

            public DailyRateSetupResult(decimal fromTime, decimal toTime, decimal fractionOfDay)
            {
                this.FractionOfDay = fractionOfDay;
                this.FromTime = fromTime;
                this.ToTime = toTime;
            }
        }
    }
}
