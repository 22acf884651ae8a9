/*
 * Builds read-only lookup lists of fixed-fee schedule rows for one engagement, each pairing a
 * fixed-fee id with display text. Each static factory wraps its arguments in its own criteria
 * class and passes it to the CSLA data portal, which runs the DataPortal_Fetch overload whose
 * parameter type matches. Every fetch unlocks the list and mutes change events, runs a
 * parameterized SQL query, adds one pair per row, and then locks the list and turns events back
 * on.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using Csla;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are FixedFeeSchedule ids; values are either the bare Deliverable text or, for task
    /// lookups, a composed "date | amount | deliverable" string.
    /// </summary>
    [Serializable]
    public class EngagementFixedFeeNameValueList : CPNameValueListBase<Guid, string>
    {
        /// <summary>
        /// Lists every non-deleted fixed fee of the engagement whose RevenueMethod is not '1',
        /// sorted by Deliverable.
        /// </summary>
        public static EngagementFixedFeeNameValueList GetList(Guid engagementId)
        {
            return Csla.DataPortal.Fetch<EngagementFixedFeeNameValueList>(new CriteriaGetList(engagementId));
        }
        /// <summary>
        /// Lists candidate parent fixed fees whose Deliverable matches inputLetters as a SQL LIKE
        /// pattern, so the caller supplies any wildcards; pass Guid.Empty as fixedFeeId when there
        /// is no fee to leave out.
        /// </summary>
        public static EngagementFixedFeeNameValueList GetParentFixedFees(Guid engagementId, Guid fixedFeeId, string inputLetters)
        {
            return Csla.DataPortal.Fetch<EngagementFixedFeeNameValueList>(new CriteriaGetParentFixedFee(engagementId, fixedFeeId, inputLetters));
        }
        /// <summary>
        /// Returns at most maxRecords task-linkable fixed fees matching inputLetters, which is
        /// stored in the criteria as SearchString.
        /// </summary>
        public static EngagementFixedFeeNameValueList GetFixedFeesForTask(Guid engagementId, string inputLetters, int maxRecords)
        {
            return Csla.DataPortal.Fetch<EngagementFixedFeeNameValueList>(new CriteriaGetFixedFeesForTask(engagementId, inputLetters, maxRecords));
        }

        #region Data Access
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            // NameValueListBase is read-only by default, so Add only works while IsReadOnly is
            // false; muting list-changed events keeps each row added here from raising its own
            // notification.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT FixedFeeId, ");
            sql.Append("       Deliverable ");
            sql.Append("FROM   FixedFeeSchedule WITH (NOLOCK) ");
            sql.Append("WHERE Deleted=0 AND EngagementId=@EngagementId ");
            // ISNULL maps a NULL RevenueMethod to 0, so rows without a method are kept rather than
            // dropped by the comparison.
            sql.Append("AND (ISNULL(RevenueMethod,0) <> '1') ");
            sql.Append("ORDER BY Deliverable ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new Csla.NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("FixedFeeId"), reader.GetString("Deliverable")));
                    }
                }
            }

            // Relocking after the reader is disposed hands callers a list that can no longer be
            // changed.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        protected void DataPortal_Fetch(CriteriaGetParentFixedFee criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            // An all-zero FixedFeeId selects the query without the self-exclusion clause; any
            // other id adds F.FixedFeeId <> @FixedFeeId so a fee is not offered as its own parent.
            if (criteria.FixedFeeId == new Guid("00000000-0000-0000-0000-000000000000"))
            {
                sql.Append("Select F.FixedFeeId, F.Deliverable From FixedFeeSchedule F  WITH (NOLOCK) ");
                sql.Append("Where F.Deleted = 0x0 And F.ScheduleItem = 0x0 And F.EngagementId = @engagementId ");
                sql.Append("And ISNULL(F.Deliverable,'') Like @inputLetters ");
                // Both branches keep only non-schedule-item rows that no live schedule item
                // (ScheduleItem = 1, Deleted = 0) already names as its ParentFixedFeeId.
                sql.Append("And NOT EXISTS(SELECT top 1 F2.Deleted FROM FixedFeeSchedule F2  WITH (NOLOCK) ");
                sql.Append("Where F2.EngagementId = @engagementId And F2.ScheduleItem = 0x1 ");
                sql.Append("And F2.ParentFixedFeeId = F.FixedFeeId AND F2.Deleted = 0x0) ");
                sql.Append("Order By F.Deliverable, F.BillingDate ");
            }
            else
            {
                sql.Append("Select F.FixedFeeId, F.Deliverable, F.BillingDate From FixedFeeSchedule F  WITH (NOLOCK) ");
                sql.Append("Where F.Deleted = 0x0 And F.ScheduleItem = 0x0 And F.EngagementId = @engagementId ");
                // With ESCAPE '|', a pattern such as "50|%%" matches deliverables that begin with
                // a literal "50%".
                sql.Append("And F.FixedFeeId <> @FixedFeeId And ISNULL(F.Deliverable,'') Like @inputLetters ESCAPE '|' ");
                sql.Append("And NOT EXISTS(SELECT top 1 F2.Deleted FROM FixedFeeSchedule F2  WITH (NOLOCK) ");
                sql.Append("Where F2.EngagementId = @engagementId And F2.ScheduleItem = 0x1 And F2.ParentFixedFeeId = F.FixedFeeId AND F2.Deleted = 0x0) ");
                sql.Append("Order By F.Deliverable, F.BillingDate ");
            }

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
                db.AddInParameter(dbCommand, "@inputLetters", System.Data.DbType.String, criteria.InputLetters);
                if (criteria.FixedFeeId != null)
                {
                    db.AddInParameter(dbCommand, "@FixedFeeId", System.Data.DbType.Guid, criteria.FixedFeeId);
                }

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new Csla.NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("FixedFeeId"), reader.GetString("Deliverable")));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        protected void DataPortal_Fetch(CriteriaGetFixedFeesForTask criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            // TOP (@MaxRecordCount) caps the row count on the server; ISNULL turns missing amounts
            // into 0 and missing deliverables into empty text before they are formatted below.
            string sql = @"SELECT TOP (@MaxRecordCount) FixedFeeID, BillingDate, ISNULL(BillingAmount, 0) BillingAmount, ISNULL(Deliverable,'') Deliverable
                        FROM FixedFeeSchedule  WITH (NOLOCK) WHERE EngagementId = @EngagementId and Deleted = 0x0  
                        And AllowTaskLink = 0x1 and ISNULL(Deliverable,'') like @SearchString ESCAPE '|'
                        ORDER BY Deliverable, BillingDate, BillingAmount";

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCommand, "@MaxRecordCount", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
                db.AddInParameter(dbCommand, "@SearchString", System.Data.DbType.String, criteria.SearchString);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // For example, a 1234.5 amount renders through "N2" as "1,234.50" under a
                        // culture that groups with commas, so the value reads like "date |
                        // 1,234.50 | Report".
                        var fixedFee = string.Format("{0} | {1} | {2}", reader.GetSmartDate("BillingDate"), reader.GetDecimal("BillingAmount").ToString("N2"), reader.GetString("Deliverable"));
                        this.Add(new Csla.NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("FixedFeeId"), fixedFee));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria
        /// <summary>
        /// Carries only the engagement id across the data portal to the first fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            //Properties

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            internal CriteriaGetList() { }
            internal CriteriaGetList(Guid engagementId)
            {
                EngagementId = engagementId;
            }
        }
        /// <summary>
        /// An all-zero FixedFeeId here is the signal for the fetch to skip the self-exclusion
        /// filter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetParentFixedFee : CPCriteriaBase<CriteriaGetParentFixedFee>
        {
            //Properties
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FixedFeeIdProperty = RegisterProperty<Guid>(c => c.FixedFeeId);
            internal Guid FixedFeeId
            {
                get { return ReadProperty<Guid>(FixedFeeIdProperty); }
                set { LoadProperty<Guid>(FixedFeeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> InputLettersProperty = RegisterProperty<string>(c => c.InputLetters);
            internal string InputLetters
            {
                get { return ReadProperty<string>(InputLettersProperty); }
                set { LoadProperty<string>(InputLettersProperty, value); }
            }

            internal CriteriaGetParentFixedFee() { }
            internal CriteriaGetParentFixedFee(Guid engagementId, Guid fixedFeeId, string inputLetters)
            {
                EngagementId = engagementId;
                FixedFeeId = fixedFeeId;
                InputLetters = inputLetters;
            }
        }

        /// <summary>
        /// SearchString is used directly as the LIKE pattern, with '|' as its escape character.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetFixedFeesForTask : CPCriteriaBase<CriteriaGetFixedFeesForTask>
        {
            //Properties

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }



            internal CriteriaGetFixedFeesForTask() { }
            internal CriteriaGetFixedFeesForTask(Guid engagementId, string searchString, int maxRecords)
            {
                EngagementId = engagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        #endregion
    }
}
