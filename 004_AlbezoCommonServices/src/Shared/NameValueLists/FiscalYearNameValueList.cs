/*
 * Supplies fiscal years as id-to-name pairs, either all rows or the non-deleted years of one
 * billing office ordered by start date. Each getter returns the MemCache entry if one exists.
 * Otherwise it loads the list through the CSLA data portal and caches it. Passing a SingleCriteria
 * that carries the office id sends the portal to the filtered fetch.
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
    public class FiscalYearNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Constructors

        public static FiscalYearNameValueList GetList()
        {
            var fyList = MemCache<FiscalYearNameValueList>.CacheGet(CacheKeys.FiscalYearNameValueList);

            if (fyList == null)
            {
                fyList = Csla.DataPortal.Fetch<FiscalYearNameValueList>();
                fyList.CachePut(CacheKeys.FiscalYearNameValueList);
            }

            return fyList;
        }


        public static FiscalYearNameValueList GetFiscalYears(Guid billingOfficeId)
        {
            // The key is the prefix plus the office id as text, which keeps it separate from the
            // bare-prefix entry that GetList uses.
            var fyList = MemCache<FiscalYearNameValueList>.CacheGet(CacheKeys.FiscalYearNameValueList + billingOfficeId.ToString());

            if (fyList == null)
            {
                fyList = Csla.DataPortal.Fetch<FiscalYearNameValueList>(new SingleCriteria<FiscalYearNameValueList, Guid>(billingOfficeId));
                fyList.CachePut(CacheKeys.FiscalYearNameValueList + billingOfficeId.ToString());
            }
            return fyList;
        }


        #endregion

        #region Data Access

        protected void DataPortal_Fetch()
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            var comm = new StringBuilder(512);
            // Unlike the office-filtered fetch, this query has no deleted filter and no ordering.
            comm.Append("SELECT FiscalYearId, ");
            comm.Append("       Name  ");
            comm.Append("FROM   FiscalYear WITH (NOLOCK) ");
           

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, comm.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())

                        base.Add(new NameValuePair(
                            reader.GetGuid("FiscalYearId"),
                            reader.GetString("Name")));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// criteria.Value holds the billing office id passed to GetFiscalYears.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<FiscalYearNameValueList, Guid> criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append(" SELECT FiscalYearID, Name FROM FiscalYear  WITH (NOLOCK) ");
            // cast(0 as bit) selects rows whose Deleted flag is off.
            sbQuery.Append(" WHERE Deleted = cast (0 as bit) and BillingOfficeID = @BillingOfficeID ");
            sbQuery.Append(" Order by StartDate ");
            

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, criteria.Value);
                
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())

                        base.Add(new NameValuePair(
                            reader.GetGuid("FiscalYearID"),
                            reader.GetString("Name")));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }

        #endregion

    }
}
