/*
 * Supplies fiscal periods as id-to-name pairs, either every row in FiscalPeriod or only the
 * non-deleted periods of one billing office and fiscal year, in start-date order. Both public
 * getters check MemCache first. On a miss they call the CSLA data portal, which picks the
 * DataPortal_Fetch overload that matches the criteria passed, and then store the loaded list under
 * the same key. Later callers get the cached list, and each fetch leaves the list read-only once
 * it is loaded.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using System.Linq.Expressions;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Logging;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
    public class FiscalPeriodNameValueList : CPNameValueListBase<Guid, string>
    {

        #region Constructors

        /// <summary>
        /// The cache key is the list prefix followed by both ids as text. Guid.ToString gives 36
        /// characters per id, so each key is the prefix plus 72 characters, and two id pairs never
        /// produce the same key. These keys also never match the bare prefix that GetList uses.
        /// </summary>
        public static FiscalPeriodNameValueList GetFiscalPeriod(Guid billingOfficeId, Guid fiscalYearId)
        {
            var fpList = MemCache<FiscalPeriodNameValueList>.CacheGet(CacheKeys.FiscalPeriodNameValueList + billingOfficeId.ToString() + fiscalYearId.ToString());

            if (fpList == null)
            {
                fpList = Csla.DataPortal.Fetch<FiscalPeriodNameValueList>(new CriteriaGetFiscalPeriod(billingOfficeId, fiscalYearId));
                fpList.CachePut(CacheKeys.FiscalPeriodNameValueList + billingOfficeId.ToString() + fiscalYearId.ToString());
            }
            return fpList;
        }

        public static FiscalPeriodNameValueList GetList()
        {
            var fpList = MemCache<FiscalPeriodNameValueList>.CacheGet(CacheKeys.FiscalPeriodNameValueList);

            if (fpList == null)
            {
                // A call with no criteria goes to the parameterless DataPortal_Fetch.
                fpList = Csla.DataPortal.Fetch<FiscalPeriodNameValueList>();
                fpList.CachePut(CacheKeys.FiscalPeriodNameValueList);
            }

            return fpList;
        }

        protected void DataPortal_Fetch()
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            var comm = new StringBuilder(512);
            // Reads every period with no deleted filter and no ordering, so the rows come back in
            // whatever order the database returns them.
            comm.Append("SELECT FiscalPeriodId, ");
            comm.Append("       Period  ");
            comm.Append("FROM   FiscalPeriod WITH (NOLOCK) ");
           

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, comm.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())

                        base.Add(new NameValuePair(
                            reader.GetGuid("FiscalPeriodId"),
                            reader.GetString("Period")));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria

        /// <summary>
        /// Carries the billing office id and fiscal year id to the filtered fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetFiscalPeriod : CPCriteriaBase<CriteriaGetFiscalPeriod>
        {
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>((Expression<Func<CriteriaGetFiscalPeriod, object>>)(c => c.BillingOfficeId));
            internal Guid BillingOfficeId
            {
                get
                {
                    return ReadProperty(BillingOfficeIdProperty);
                }
                set
                {
                    LoadProperty(BillingOfficeIdProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>((Expression<Func<CriteriaGetFiscalPeriod, object>>)(c => c.FiscalYearId));
            internal Guid FiscalYearId
            {
                get
                {
                    return ReadProperty(FiscalYearIdProperty);
                }
                set
                {
                    LoadProperty(FiscalYearIdProperty, value);
                }
            }

            internal CriteriaGetFiscalPeriod()
            {
            }

            internal CriteriaGetFiscalPeriod(Guid billingOfficeId, Guid fiscalYearId)
            {
                this.BillingOfficeId = billingOfficeId;
                this.FiscalYearId = fiscalYearId;
            }
        }
        #endregion

        #region Internal Data Access

        /// <summary>
        /// The filtered load returns only non-deleted periods for the given office and year,
        /// ordered by StartDate, so the list follows the order in which the periods begin.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFiscalPeriod criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append(" select FiscalPeriodID, Period ");
            sbQuery.Append(" from FiscalPeriod WITH (NOLOCK) ");
            sbQuery.Append(" where deleted = 0x0 and BillingOfficeID = @BillingOfficeId and FiscalYearID = @FiscalYearId ");
            sbQuery.Append(" Order by StartDate ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, criteria.FiscalYearId);
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // The loop has no braces, so the Add below is its body.
                    while (reader.Read())

                        base.Add(new NameValuePair(
                            reader.GetGuid("FiscalPeriodId"),
                            reader.GetString("Period")));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion

    }
}
