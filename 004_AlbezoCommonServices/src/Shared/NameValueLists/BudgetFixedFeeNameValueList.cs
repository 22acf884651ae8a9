/*
 * Loads budget fixed-fee deliverables as pairs keyed by BudgetFixedFeeId, by two routes. GetList
 * reads a per-budget working table, whose query text is prepared for the logged-in user and
 * budget. It left-joins the parentless fee-schedule rows to get an engagement deliverable name and
 * matches names by prefix. GetBudgetFixedFee reads the BudgetFixedFee table with a caller-supplied
 * LIKE pattern and a row limit, and fills only id and name. Each factory's criteria type steers
 * the data portal to its own DataPortal_Fetch overload, and nothing is cached.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;
    using System.Linq;

    using Csla;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.Extensions;

    /// <summary>
    /// Keyed by BudgetFixedFeeId, with a Result as each value.
    /// </summary>
    [Serializable]
    public class BudgetFixedFeeNameValueList : CPNameValueListBase<Guid, BudgetFixedFeeNameValueList.Result>
    {
        #region Factory Methods
        /// <summary>
        /// The fetch appends % to searchLetter, so "Ph" matches names starting with "Ph". budgetId
        /// also goes into the query preparation that picks the working data.
        /// </summary>
        public static BudgetFixedFeeNameValueList GetList(Guid budgetId, String searchLetter)
        {
            return DataPortal.Fetch<BudgetFixedFeeNameValueList>(new CriteriaGetFixedFee(budgetId, searchLetter));
        }
        /// <summary>
        /// searchString becomes the whole LIKE pattern with nothing added, so callers supply their
        /// own wildcards, e.g. "%design%". The query returns up to maxRecords plus one rows.
        /// </summary>
        public static BudgetFixedFeeNameValueList GetBudgetFixedFee(string searchString, int maxRecords)
        {
            return DataPortal.Fetch<BudgetFixedFeeNameValueList>(new CriteriaBudgetFixedFee(searchString, maxRecords));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Carries budget id and search text through the data portal as registered properties.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetFixedFee : CPCriteriaBase<CriteriaGetFixedFee>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Lets the criteria be created without arguments, as data portal serialization
            /// requires.
            /// </summary>
            internal CriteriaGetFixedFee()
            {
            }

            internal CriteriaGetFixedFee(Guid budgetId, string searchString)
            {
                BudgetId = budgetId;
                SearchString = searchString;
            }
        }
        /// <summary>
        /// Runs for GetList. Events are off and the list is writable while rows are added, then
        /// both are restored.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFixedFee criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var query = new System.Text.StringBuilder();
            // ISNULL turns missing names into empty strings, so the GetString reads below see ""
            // rather than null for these two columns.
            query.Append("SELECT F.BudgetFixedFeeId, ISNULL(F.DeliverableName,'') as DeliverableName, ISNULL(EF.Deliverable,'') as EngDeliverable,  ");
            // The amount falls back in order: ExpectedRevAmt, else DeliverableAmount, else 0. With
            // ExpectedRevAmt null and DeliverableAmount 250, the result is 250.
            query.Append("isNull(F.ExpectedRevAmt,isNull(F.DeliverableAmount,0)) as DeliverableAmount, F.BudgetFixedFeeDate, F.FixedFeeId ");
            query.Append("FROM [~BudgetWrkFixedFee] F ");
            // Only schedule rows whose parent id is null or the empty Guid are joined. A fee with
            // no such row still appears, with EngDeliverable as "".
            query.Append("LEFT OUTER JOIN FixedFeeSchedule EF WITH(NOLOCK) ON F.FixedFeeId=EF.FixedFeeId AND (EF.ParentFixedFeeId IS NULL OR EF.ParentFixedFeeId='00000000-0000-0000-0000-000000000000') ");
            // Rows whose UserAction is 'D' are dropped, while a null UserAction counts as '' and
            // stays. The deliverable name is upper-cased before it is compared with the pattern.
            query.Append("WHERE ISNULL(F.UserAction,'') <> 'D' AND UPPER(F.DeliverableName) like @search ESCAPE '|' ");
            query.Append("ORDER BY F.DeliverableName ");

            // The query text goes through ParseQueryForTempDb with the logged-in user's Guid and
            // the budget id. GlobalContext must hold "LoggedInUser" as Guid text; a missing or
            // non-Guid value makes this line throw.
            using (var newCommand = CPUtilities.GetSqlStringCommand(db, query.ToString().ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {
                // Appending % turns the search text into a prefix match.
                db.AddInParameter(newCommand, "@search", System.Data.DbType.String, criteria.SearchString + "%");
                using (var dr = new CPSafeDataReader(db.ExecuteReader(newCommand)))
                {
                    while (dr.Read())
                    {
                        // The id is used both as the pair's key and inside the Result. FixedFeeId
                        // is read as a nullable Guid, so a null column gives null.
                        this.Add(new NameValuePair(dr.GetGuid("BudgetFixedFeeId"), new Result(dr.GetGuid("BudgetFixedFeeId"), dr.GetString("DeliverableName"), dr.GetDateTime("BudgetFixedFeeDate"), dr.GetDecimal("DeliverableAmount"), dr.GetString("EngDeliverable"), dr.GetNullableGuid("FixedFeeId"))));
                    }

                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Carries a ready-made LIKE pattern and a row limit through the data portal.
        /// </summary>
        [Serializable]
        protected internal class CriteriaBudgetFixedFee : CPCriteriaBase<CriteriaBudgetFixedFee>
        {
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaBudgetFixedFee()
            { }

            internal CriteriaBudgetFixedFee(string searchString, int maxRecords)
            {
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        /// <summary>
        /// Runs for GetBudgetFixedFee, with the same event and read-only handling around the load.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaBudgetFixedFee criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var query = new System.Text.StringBuilder();
            // TOP takes MaxRecords + 1 rows, so 20 returns up to 21. DISTINCT applies to the id
            // and name pair.
            query.Append("SELECT DISTINCT TOP ( @MaxRecords + 1 ) BudgetFixedFeeId, ISNULL(DeliverableName,'') as DeliverableName ");
            query.Append("FROM BudgetFixedFee WITH (NOLOCK) ");
            query.Append("WHERE Deleted=0 ");
            query.Append("AND DeliverableName LIKE @SearchString ESCAPE '|' ");
            query.Append("ORDER BY DeliverableName");

            using (var newCommand = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                db.AddInParameter(newCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(newCommand, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(newCommand)))
                {
                    while (dr.Read())
                    {
                        // Only id and name come from the row. The amount is set to 0, the date is
                        // a SmartDate converted from a null DateTime?, and the engagement fields
                        // stay at their defaults.
                        this.Add(new NameValuePair(dr.GetGuid("BudgetFixedFeeId"), new Result(dr.GetGuid("BudgetFixedFeeId"), dr.GetString("DeliverableName"), 0, (SmartDate)(DateTime?)null)));
                    }
                }  
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #region Factory Types
        /// <summary>
        /// Value half of each pair. Ids and names are read through GetProperty with CSLA
        /// authorization, while amount and date use ReadProperty, which skips it.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);
            public Guid BudgetFixedFeeId
            {
                get { return GetProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> DeliverableNameProperty = RegisterProperty<string>(c => c.DeliverableName);
            public string DeliverableName
            {
                get { return GetProperty(DeliverableNameProperty); }
                set { LoadProperty(DeliverableNameProperty, value); }
            }

            public static readonly PropertyInfo<decimal> DeliverableAmountProperty = RegisterProperty<decimal>(c => c.DeliverableAmount);
            public decimal DeliverableAmount
            {
                get { return ReadProperty(DeliverableAmountProperty); }
                set { LoadProperty(DeliverableAmountProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> BudgetFixedFeeDateProperty = RegisterProperty<SmartDate>(c => c.BudgetFixedFeeDate);
            public SmartDate BudgetFixedFeeDate
            {
                get { return ReadProperty(BudgetFixedFeeDateProperty); }
                set { LoadProperty(BudgetFixedFeeDateProperty, value); }
            }

            public static readonly PropertyInfo<string> EngDeliverableProperty = RegisterProperty<string>(c => c.EngDeliverable);
            public string EngDeliverable
            {
                get { return GetProperty(EngDeliverableProperty); }
                set { LoadProperty(EngDeliverableProperty, value); }
            }

            /// <summary>
            /// Filled from the working row's FixedFeeId. It is null when that column is null or
            /// when the four-argument constructor is used.
            /// </summary>
            public static readonly PropertyInfo<Guid?> EngFixedFeeIdProperty = RegisterProperty<Guid?>(c => c.EngFixedFeeId);
            public Guid? EngFixedFeeId
            {
                get { return GetProperty(EngFixedFeeIdProperty); }
                set { LoadProperty(EngFixedFeeIdProperty, value); }
            }

            #endregion
            #region "Constructors"
            public Result()
            { }

            /// <summary>
            /// Used by the GetList fetch to fill every field, including the engagement deliverable
            /// and its fee id.
            /// </summary>
            public Result(Guid budgetFixedFeeId, string deliverable, SmartDate fixedFeeDate, decimal deliverableAmount, string engDeliverable, Guid? engFixedFeeId)
            {
                this.BudgetFixedFeeId = budgetFixedFeeId;
                this.DeliverableName = deliverable;
                this.DeliverableAmount = deliverableAmount;
                this.BudgetFixedFeeDate = fixedFeeDate;
                this.EngDeliverable = engDeliverable;
                this.EngFixedFeeId = engFixedFeeId;
            }

            /// <summary>
            /// Used by the BudgetFixedFee fetch. It leaves EngDeliverable and EngFixedFeeId unset.
            /// </summary>
            public Result(Guid budgetFixedFeeId, string deliverable, decimal deliverableAmount, SmartDate fixedFeeDate)
            {
                this.BudgetFixedFeeId = budgetFixedFeeId;
                this.DeliverableName = deliverable;
                this.DeliverableAmount = deliverableAmount;
                this.BudgetFixedFeeDate = fixedFeeDate;
            }
            #endregion
        }
        #endregion
    }
}
