/*
 * Loads, for one engagement, the fixed fee schedule rows that are not deleted and are allowed to
 * link to tasks. Each row becomes a pair of fixed fee id and a display text of the form
 * "deliverable | billing date | billing amount". Either GetList overload packs its arguments into
 * a CriteriaExpenseFixedFee and hands it to DataPortal.Fetch, which creates the list and runs
 * DataPortal_Fetch with that criteria. The fetch chooses between an unfiltered query and one that
 * filters deliverable by search text and caps the row count, then fills the list while it is
 * briefly unlocked.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name/value list of the fixed fee schedule entries of an engagement, keyed by fixed fee id,
    /// with a description built from deliverable, billing date and billing amount.
    /// </summary>
    [Serializable()]
    public class ExpenseFixedFeeNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Factory Methods

        /// <summary>
        /// Sets the search string to empty and max records to zero, which sends DataPortal_Fetch
        /// down the unfiltered query, so every linkable fixed fee of the engagement is returned.
        /// </summary>
        public static ExpenseFixedFeeNameValueList GetList(Guid EngagementId)
        {
            return DataPortal.Fetch<ExpenseFixedFeeNameValueList>(new CriteriaExpenseFixedFee(EngagementId));
        }

        /// <summary>
        /// The search text is matched anywhere inside deliverable and maxRecords caps the rows
        /// returned; passing "" and 0 together gives the same result as the one-argument overload.
        /// </summary>
        public static ExpenseFixedFeeNameValueList GetList(Guid EngagementId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<ExpenseFixedFeeNameValueList>(new CriteriaExpenseFixedFee(EngagementId, searchString, maxRecords));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Serializable criteria passed through the data portal; its three values are registered
        /// properties, so they travel with the object.
        /// </summary>
        [Serializable]
        protected internal class CriteriaExpenseFixedFee : CPCriteriaBase<CriteriaExpenseFixedFee>
        {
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

            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            internal short MaxRecords
            {
                get { return ReadProperty<short>(MaxRecordsProperty); }
                set { LoadProperty<short>(MaxRecordsProperty, value); }
            }

            internal CriteriaExpenseFixedFee()
            {
            }

            internal CriteriaExpenseFixedFee(Guid engagementId)
            {
                this.EngagementId = engagementId;
                this.SearchString = string.Empty;
                this.MaxRecords = 0;
            }

            internal CriteriaExpenseFixedFee(Guid engagementId, string searchString, short maxRecords)
            {
                this.EngagementId = engagementId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        protected void DataPortal_Fetch(CriteriaExpenseFixedFee criteria)
        {
            var statement = new StringBuilder();

            // Change notifications are switched off and the read-only lock is lifted so Add can
            // fill the list; both are restored once loading ends.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            DbCommand cmd;

            var _db = CPUtilities.CreateDatabase();

            // The plain query runs only when both filters are absent; a non-zero MaxRecords or a
            // non-empty SearchString takes the filtered branch. Example: MaxRecords 0 with search
            // "abc" takes the filtered branch, where TOP (0) returns no rows.
            if (criteria.MaxRecords == 0 && criteria.SearchString.Length == 0)
            {
                statement.Append("SELECT   fixedfeeid, ");
                // The description is at most 20 characters of deliverable, then the billing date
                // and the amount cast to text, joined by " | ".
                statement.Append("         Left(Isnull(deliverable,''),20) ");
                statement.Append("         + ' | ' ");
                statement.Append("         + Cast(Isnull(billingdate,'') AS VARCHAR(12)) ");
                statement.Append("         + ' | ' ");
                statement.Append("         + Cast(Isnull(billingamount,0) AS VARCHAR(20)) AS FixedFeeDescription ");
                statement.Append("FROM     fixedfeeschedule ");
                statement.Append("WHERE    engagementid = @EngagementId ");
                statement.Append("         AND deleted = 0 ");
                statement.Append("         AND allowtasklink = 1 ");
                statement.Append("ORDER BY deliverable, ");
                statement.Append("         billingdate, ");
                statement.Append("         billingamount ");

                cmd = CPUtilities.GetSqlStringCommand(_db, statement.ToString());
                _db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
            }
            else
            {
                // TOP takes its count from a parameter, so the limit is sent as data rather than
                // written into the SQL text.
                statement.Append("SELECT   top (@MaxRecords) fixedfeeid, ");
                statement.Append("         Left(Isnull(deliverable,''),20) ");
                statement.Append("         + ' | ' ");
                statement.Append("         + Cast(Isnull(billingdate,'') AS VARCHAR(12)) ");
                statement.Append("         + ' | ' ");
                statement.Append("         + Cast(Isnull(billingamount,0) AS VARCHAR(20)) AS FixedFeeDescription ");
                statement.Append("FROM     fixedfeeschedule ");
                statement.Append("WHERE    engagementid = @EngagementId ");
                statement.Append("         AND deleted = 0 ");
                statement.Append("         AND allowtasklink = 1 ");
                // The search text is wrapped in % wildcards so it matches anywhere in deliverable;
                // '|' is the escape character, so a search of "50|%" matches a literal "50%".
                statement.Append("         AND deliverable LIKE '%' + @SearchString + '%' ESCAPE '|'");
                statement.Append("ORDER BY deliverable, ");
                statement.Append("         billingdate, ");
                statement.Append("         billingamount ");

                cmd = CPUtilities.GetSqlStringCommand(_db, statement.ToString());
                // MaxRecords is a short but is bound as Int32; every short value fits.
                _db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                _db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                _db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
            }
            
            // Disposes whichever command the chosen branch built, after the reader has been
            // closed.
            using (cmd)
            {
                using (var dr = new CPSafeDataReader(_db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Pairs are added in the query's order of deliverable, billing date and
                        // billing amount.
                        this.Add(new NameValuePair(
                            dr.GetGuid("FixedFeeId"),
                            dr.GetString("FixedFeeDescription")));
                    }
                }
            }

            // Locks the list again and turns notifications back on, so callers get a read-only
            // list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
