// FILE:          Shared/NameValueLists/Engagements/EngagementStatusNameValueList.cs
// ROOT:          Albezo.CommonServices.Shared.NameValueLists
// CLASS:         EngagementStatusNameValueList
// INHERITS:      CPNameValueListBase<string, string>

using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using CASCore = Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    #region EngagementStatusNameValueList Class

    /// <summary>
    /// Loads engagement status code and description pairs into a read-only list through the CSLA
    /// data portal. Each public factory either passes no criteria or wraps its arguments in a
    /// criteria object, and DataPortal.Fetch runs the DataPortal_Fetch overload whose parameter
    /// type matches. That overload runs one SQL query and adds a NameValuePair for each row. Only
    /// the unfiltered list is kept in the in-memory cache; the billing-office and search lookups
    /// query the database on every call.
    /// </summary>
    [Serializable()]
    public class EngagementStatusNameValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods

        public EngagementStatusNameValueList() { }


        /// <summary>
        /// Looks in the Standard cache region first and goes to the database only on a miss (null).
        /// The pattern and count arguments are not part of the cache key: Filter is applied to the
        /// single cached list on each call, so one cache entry serves every pattern.
        /// </summary>
        public static EngagementStatusNameValueList GetEngagementStatus(string pattern = null, int count = 0)
        {
            EngagementStatusNameValueList engagementStatusNameValueList = CASCore.MemCache<EngagementStatusNameValueList>.CacheGet(CASCore.CacheKeys.EngagementStatusNameValueList, CASCore.CacheRegion.Standard, false);
            if (engagementStatusNameValueList == null)
            {
                engagementStatusNameValueList = DataPortal.Fetch<EngagementStatusNameValueList>();
                // The list is stored only after a successful fetch; if DataPortal.Fetch throws,
                // nothing is cached and the next call tries the database again.
                CASCore.MemCacheExtension.CachePut(engagementStatusNameValueList, CASCore.CacheKeys.EngagementStatusNameValueList, CASCore.CacheRegion.Standard, null, false, false);
            }
            return Filter<EngagementStatusNameValueList>(engagementStatusNameValueList, pattern, count);
        }

        /// <summary>
        /// Not cached: each call builds a criteria object and runs the workflow join for that
        /// office.
        /// </summary>
        public static EngagementStatusNameValueList GetEngagementStatusByBillingOfficeId(Guid BillingOfficeId)
        {
            return DataPortal.Fetch<EngagementStatusNameValueList>(new CriteriaGetEngagementStatusByBillingOfficeId(BillingOfficeId));
        }

        /// <summary>
        /// searchString is sent as a LIKE pattern unchanged, so the caller supplies any wildcards
        /// and escapes; nothing here adds % around it.
        /// </summary>
        public static EngagementStatusNameValueList GetEngagementStatusByInputLetter(Guid BillingOfficeId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<EngagementStatusNameValueList>(new CriteriaGetEngagementStatusByInputLetter(BillingOfficeId, searchString, maxRecords));
        }
        #endregion

        #region DataAccess

        #region DataPortal_Fetch
        /// <summary>
        /// Handles the criteria-less fetch from GetEngagementStatus. The list is unlocked and
        /// change notifications are silenced while rows are added, then relocked and re-enabled.
        /// Add on a read-only list would fail, and without the silencing each Add would raise its
        /// own ListChanged event.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;



            Database db = CPUtilities.CreateDatabase();
            // Rows flagged Deleted are skipped and the rest are sorted by Description, so the list
            // is in display order rather than code order. NOLOCK lets the read proceed without
            // waiting on writers' locks.
            string comText = "SELECT Code, Description FROM EngagementStatus  WITH (NOLOCK) WHERE Deleted = 0 order by Description";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, comText))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Code becomes the key and Description the value of each pair.
                        Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        protected void DataPortal_Fetch(CriteriaGetEngagementStatusByBillingOfficeId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Database db = CPUtilities.CreateDatabase();
            StringBuilder comText = new StringBuilder();
            // DISTINCT also covers the workflow columns, so a status code used by several workflow
            // rows of the office yields one pair per row. Only Code and Description are read back
            // from the result.
            comText.Append("SELECT DISTINCT ES.Code, ES.Description, EWF.Step, EWF.EngagementWorkFlowId, EWF.Billable ");
            comText.Append("FROM EngagementStatus ES, EngagementWorkFlow EWF WHERE ES.Code = EWF.EngagementStatusCode ");
            comText.Append("AND ES.Deleted = 0 AND EWF.Unused = 0 AND EWF.BillingOfficeId = @BillingOfficeId ");
            // Ordering by Step first lists statuses in workflow sequence, and Description orders
            // statuses on the same step.
            comText.Append("ORDER BY EWF.Step, ES.Description");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, comText.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        protected void DataPortal_Fetch(CriteriaGetEngagementStatusByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Database db = CPUtilities.CreateDatabase();
            StringBuilder comText = new StringBuilder();
            // TOP takes one more row than MaxRecords, so the list can hold MaxRecords + 1 pairs.
            // For maxRecords 10, up to 11 rows come back.
            comText.Append("SELECT TOP ( @MaxRecords + 1 ) ");
            comText.Append("        ES.Code, ES.Description, EWF.Step, EWF.EngagementWorkFlowId, EWF.Billable ");
            comText.Append("FROM EngagementStatus ES, EngagementWorkFlow EWF WHERE ES.Code = EWF.EngagementStatusCode ");
            comText.Append("AND ES.Deleted = 0 AND EWF.Unused = 0 AND EWF.BillingOfficeId = @BillingOfficeId ");
            // '|' is the escape character: the pattern 'A%' matches descriptions starting with A,
            // while 'A|%' matches only the literal text A%.
            comText.Append("AND ES.Description LIKE @SearchString ESCAPE '|' ");
            comText.Append("ORDER BY EWF.Step, ES.Description");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, comText.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
        #endregion


        #region CriteriaGetEngagementStatusByBillingOfficeId Class

        /// <summary>
        /// Carries the billing office id across the data portal. CSLA picks the DataPortal_Fetch
        /// overload by this type, so it must stay distinct from the other criteria class even
        /// though both carry a BillingOfficeId.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementStatusByBillingOfficeId : CPCriteriaBase<CriteriaGetEngagementStatusByBillingOfficeId>
        {
            #region Properties               
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetEngagementStatusByBillingOfficeId() { }

            internal CriteriaGetEngagementStatusByBillingOfficeId(Guid billingOfficeId)
            {
                BillingOfficeId = billingOfficeId;
            }
            #endregion
        } //criteria
        #endregion

        #region CriteriaGetEngagementStatusByInputLetter Class

        /// <summary>
        /// Bundles the office id, LIKE pattern and row limit for the search fetch. LoadProperty and
        /// ReadProperty set and read the values without running business rules or authorization
        /// checks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementStatusByInputLetter : CPCriteriaBase<CriteriaGetEngagementStatusByInputLetter>
        {
            #region Properties               
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetEngagementStatusByInputLetter() { }

            internal CriteriaGetEngagementStatusByInputLetter(Guid billingOfficeId, string searchString, int maxRecords)
            {
                BillingOfficeId = billingOfficeId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion

        } //criteria

        #endregion
    }
    #endregion
}
