/*
 * Loads three read-only lookup lists of Guid-keyed records from SQL Server through the CSLA data
 * portal: fiscal periods, competitor categories and competitor knowledge attachments. Each list
 * class has static factory methods that call DataPortal.Fetch with a nested criteria object. CSLA
 * routes each call to the DataPortal_Fetch overload whose parameter type matches that criteria
 * object, or to the parameterless overload when no criteria is passed. Each fetch unlocks the
 * list, adds one NameValuePair per row read through CPSafeDataReader, and then locks the list
 * again. Only the parameterless fiscal-period list is kept in the shared memory cache.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;
using System.Data.Common;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    #region BudgetFiscalPeriodNameValueList

    /// <summary>
    /// Each pair's key is the FiscalPeriodId, and its value is a Result that also holds the period
    /// name, start and end dates, and fiscal year.
    /// </summary>
    [Serializable]
    public class BudgetFiscalPeriodNameValueList : CPNameValueListBase<Guid, BudgetFiscalPeriodNameValueList.Result>
    {
        /// <summary>
        /// Filtered load for one budget, project, billing office and revision. It reads the
        /// database on every call and never touches the cache, so callers get fresh data for each
        /// combination of filters.
        /// </summary>
        public static BudgetFiscalPeriodNameValueList GetList(Guid BudgetId, Guid ProjectId, Guid BillingOfficeId, Guid RevisionId)
        {
            return DataPortal.Fetch<BudgetFiscalPeriodNameValueList>(new CriteriaGetFiscalPeriod(BudgetId, ProjectId, BillingOfficeId, RevisionId));
        }
        /// <summary>
        /// Unfiltered load of every fiscal period, shared through CPCache under a single key. Only
        /// the first call after the cache is cleared or expires goes to the database; later calls
        /// get the same cached instance back.
        /// </summary>
        public static BudgetFiscalPeriodNameValueList GetList()
        {
            var ExistingList = CPCache.MemCache<BudgetFiscalPeriodNameValueList>.CacheGet(CPCache.CacheKeys.BudgetFiscalPeriodNameValueList);
            // On a miss, the list is fetched and then stored under the same key it was looked up
            // by. Any change to the key would cause a database read on every call.
            if (ExistingList == null)
            {
                ExistingList = DataPortal.Fetch<BudgetFiscalPeriodNameValueList>();
                ExistingList.CachePut(CPCache.CacheKeys.BudgetFiscalPeriodNameValueList);
            }
            return ExistingList;
        }
        #region Server Code

        protected void DataPortal_Fetch(CriteriaGetFiscalPeriod criteria)
        {
            // The list is normally read-only, so it is unlocked before the Add calls. List-changed
            // events stay off while it loads, so that bound listeners are not notified once per
            // row.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
            // The SQL text comes from TempDbUtility.ParseQueryForTempDb, given the logged-in user
            // and the budget Id. GlobalContext["LoggedInUser"] must hold a Guid-formatted value:
            // if the entry is missing, ToString throws, and if the text is not a Guid, the Guid
            // constructor throws.
            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, TempDbUtility.ParseQueryForTempDb("[~BGT_GetSummaryFiscalPeriods]", new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {
                sqlDatabase.AddInParameter(selectCommand, "@BudgetId", DbType.Guid, criteria.BudgetId);
                sqlDatabase.AddInParameter(selectCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                sqlDatabase.AddInParameter(selectCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                sqlDatabase.AddInParameter(selectCommand, "@RevisionId", DbType.Guid, criteria.RevisionId);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(sqlDatabase.ExecuteReader(selectCommand)))
                {
                    while (dataReader.Read())
                    {
                        // FiscalPeriodId is read twice, once as the pair key and once inside
                        // Result. The Result constructor takes its arguments in the order id,
                        // name, start date, end date, fiscal year id.
                        Add(new NameValuePair(dataReader.GetGuid("FiscalPeriodId"), new Result(dataReader.GetGuid("FiscalPeriodId"),dataReader.GetString("FYName"), dataReader.GetSmartDate("SDate"), dataReader.GetSmartDate("ENDate"), dataReader.GetGuid("FiscalYearId"))));
                    }
                }
            }
            // The list is locked again and events are turned back on only after every row is
            // added. Consumers therefore see the complete list as read-only.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Runs for the parameterless GetList and reads every row of FiscalPeriod with no filter.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
            // Period, StartDate and EndDate are aliased to FYName, SDate and ENDate. This lets the
            // row mapping below match the column names used by the filtered fetch.
            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, "SELECT FiscalPeriodId,Period 'FYName',StartDate 'SDate',EndDate 'ENDate',FiscalYearId FROM FiscalPeriod WITH (NOLOCK)"))
            {
                using (CPSafeDataReader dataReader = new CPSafeDataReader(sqlDatabase.ExecuteReader(selectCommand)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(dataReader.GetGuid("FiscalPeriodId"), new Result(dataReader.GetGuid("FiscalPeriodId"), dataReader.GetString("FYName"), dataReader.GetSmartDate("SDate"), dataReader.GetSmartDate("ENDate"), dataReader.GetGuid("FiscalYearId"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #region Criteria

        /// <summary>
        /// Carries the four filter Guids across the data portal. Because its type differs from the
        /// other fetches, CSLA picks the filtered DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        internal protected class CriteriaGetFiscalPeriod : CPCriteriaBase<CriteriaGetFiscalPeriod>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }
            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
            internal static PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }
            internal CriteriaGetFiscalPeriod() { }
            /// <summary>
            /// Each value is stored through LoadProperty in a registered CSLA property, so it
            /// travels with the serialized criteria.
            /// </summary>
            internal CriteriaGetFiscalPeriod(Guid BudgetId, Guid ProjectId, Guid BillingOfficeId, Guid RevisionId)
            {
                this.BudgetId = BudgetId;
                this.ProjectId = ProjectId;
                this.BillingOfficeId = BillingOfficeId;
                this.RevisionId = RevisionId;
            }
        }

        #endregion
        #region Result Class

        /// <summary>
        /// Read-only record for one fiscal period. The setters call LoadProperty, so they assign
        /// values without running authorization or business rules.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>(c => c.FiscalYearId);
            public Guid FiscalYearId
            {
                get { return ReadProperty(FiscalYearIdProperty); }
                set { LoadProperty(FiscalYearIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> FiscalPeriodIdProperty = RegisterProperty<Guid>(c => c.FiscalPeriodId);
            public Guid FiscalPeriodId
            {
                get { return ReadProperty(FiscalPeriodIdProperty); }
                set { LoadProperty(FiscalPeriodIdProperty, value); }
            }
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return ReadProperty(NameProperty); }
                set { LoadProperty(NameProperty, value); }
            }
            public static readonly PropertyInfo<SmartDate> FStartDateProperty = RegisterProperty<SmartDate>(c => c.FStartDate);
            public SmartDate FStartDate
            {
                get { return ReadProperty(FStartDateProperty); }
                set { LoadProperty(FStartDateProperty, value); }
            }
            public static readonly PropertyInfo<SmartDate> FEndDateProperty = RegisterProperty<SmartDate>(c => c.FEndDate);
            public SmartDate FEndDate
            {
                get { return ReadProperty(FEndDateProperty); }
                set { LoadProperty(FEndDateProperty, value); }
            }
            public Result()
            {
            }
            /// <summary>
            /// The parameters come in a different order from the property declarations: the fiscal
            /// year id comes last here.
            /// </summary>
            public Result(Guid fiscalPeriodId, string name, SmartDate startDate, SmartDate endDate,Guid fiscalYearId)
            {
                this.FiscalPeriodId = fiscalPeriodId;
                this.Name = name;
                this.FStartDate = startDate;
                this.FEndDate = endDate;
                this.FiscalYearId = fiscalYearId;
            }
        }
        #endregion
    }
    #endregion
    #region CompetitorCategoryNameValueList

    /// <summary>
    /// Each pair maps a CategoryId to a Result holding the category name and a count of child
    /// categories. Categories marked deleted are never returned, and only categories whose ITD flag
    /// matches the requested value are included.
    /// </summary>
    [Serializable]
    public class CompetitorCategoryNameValueList : CPNameValueListBase<Guid, CompetitorCategoryNameValueList.Result>
    {
        /// <summary>
        /// Returns the categories that can be offered alongside the given category. The query for
        /// this is built in the DataPortal_Fetch overload that takes CriteriaGetCategories.
        /// </summary>
        public static CompetitorCategoryNameValueList GetCategories(System.Guid CategoryId,bool Itd)
        {
            return DataPortal.Fetch<CompetitorCategoryNameValueList>(new CriteriaGetCategories(CategoryId, Itd));
        }

        /// <summary>
        /// Returns the direct children of the given category, as recorded in
        /// CompetitorCategoryRelation, each with its own child count.
        /// </summary>
        public static CompetitorCategoryNameValueList GetCategoryChildren(System.Guid CategoryId, bool Itd)
        {
            return DataPortal.Fetch<CompetitorCategoryNameValueList>(new CriteriaGetCategoryChildren(CategoryId, Itd));
        }

        #region Server Code

        /// <summary>
        /// Builds one of two SQL statements, depending on whether the criteria holds a category.
        /// ChildCount is always 0 in the results of this fetch.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCategories criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
            StringBuilder selectStatement = new StringBuilder();

            // For a Guid?, ToString gives an empty string when there is no value and 36 characters
            // otherwise. So a null CategoryId takes the else branch, while any Guid, Guid.Empty
            // included, takes this one.
            if (criteria.CategoryId.ToString().Length > 0)
            {
                // Lists every category except the given one and those it excludes through the
                // joined subquery.
                selectStatement.Append("SELECT CC.CategoryId, ");
                selectStatement.Append("       CC.[Name]  ");
                selectStatement.Append("FROM   CompetitorCategory CC WITH (NOLOCK) ");
                selectStatement.Append("    LEFT OUTER JOIN (SELECT cr.ChildCompetitorCategoryId ");
                selectStatement.Append("                FROM CompetitorCategoryRelation cr With (NOLOCK) ");
                selectStatement.Append("                    INNER JOIN CompetitorCategoryRelation cr1 WITH (NOLOCK) ");
                selectStatement.Append("                    ON cr.ParentCompetitorCategoryId = cr1.ChildCompetitorCategoryId ");
                selectStatement.Append("                WHERE cr.ParentCompetitorCategoryId = @CategoryId) A ON CC.CategoryId = A.ChildCompetitorCategoryId ");
                // Rows whose CategoryId matched the subquery are dropped by the IS NULL test. The
                // subquery returns the children of @CategoryId only when @CategoryId is itself a
                // child in some relation row, because of the inner join on cr1. If @CategoryId has
                // no parent, no rows are excluded beyond the category itself.
                selectStatement.Append("WHERE A.ChildCompetitorCategoryId IS NUll AND CC.CategoryId <> @CategoryId AND CC.Deleted = 0 AND CC.ITD = @ITD ");
                selectStatement.Append("   ORDER BY CC.[Name]  ");
            }
            else
            {
                // With no category, every category that is not deleted and has a matching ITD flag
                // is returned, sorted by name.
                selectStatement.Append("SELECT CC.CategoryId, ");
                selectStatement.Append("       CC.[Name]  ");
                selectStatement.Append("FROM   CompetitorCategory CC WITH (NOLOCK) ");
                selectStatement.Append("WHERE Deleted = 0 AND ITD = @ITD ORDER BY [Name] ");
            }
            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, selectStatement.ToString()))
            {
                // The parameters added must match the statement chosen above: the first statement
                // needs both @CategoryId and @ITD, the second only @ITD.
                if (criteria.CategoryId.ToString().Length > 0)
                {
                    sqlDatabase.AddInParameter(selectCommand, "@CategoryId", DbType.Guid, criteria.CategoryId);
                    sqlDatabase.AddInParameter(selectCommand, "@ITD", DbType.Boolean, criteria.Itd);
                }
                else
                {
                    sqlDatabase.AddInParameter(selectCommand, "@ITD", DbType.Boolean, criteria.Itd);
                }
                using (CPSafeDataReader dataReader = new CPSafeDataReader(sqlDatabase.ExecuteReader(selectCommand)))
                {
                    while (dataReader.Read())
                    {
                        // No child count is queried in this fetch, so 0 is stored for every row.
                        Add(new NameValuePair(dataReader.GetGuid("CategoryId"), new Result(dataReader.GetString("Name"), 0)));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Reads the children of criteria.CategoryId from CompetitorCategoryRelation, joined to
        /// CompetitorCategory for the name, deleted flag and ITD flag.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCategoryChildren criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
            StringBuilder selectStatement = new StringBuilder();
            selectStatement.Append("SELECT cr.ChildCompetitorCategoryId CategoryId, ");
            selectStatement.Append("    cc.Name, ");
            // The correlated subquery counts distinct non-deleted categories with the same ITD
            // value whose ParentCategoryId column equals this child. The count comes from
            // CompetitorCategory.ParentCategoryId, not from the relation table used for the outer
            // join.
            selectStatement.Append("    (SELECT COUNT( Distinct cl.CategoryId) FROM CompetitorCategory cl WITH (NOLOCK) WHERE cr.ChildCompetitorCategoryId=cl.ParentCategoryId AND ITD=@ITD AND Deleted = 0x0) ChildCount ");
            selectStatement.Append("FROM   CompetitorCategoryRelation cr WITH (NOLOCK) ");
            selectStatement.Append("INNER JOIN CompetitorCategory cc WITH (NOLOCK) ON cr.ChildCompetitorCategoryId = cc.CategoryId ");
            // Children that are deleted or whose ITD flag does not match are left out, and the
            // rest are sorted by name.
            selectStatement.Append("WHERE cr.ParentCompetitorCategoryId = @CategoryId  AND cc.ITD = @ITD AND cc.Deleted = 0 ORDER BY cc.Name ");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, selectStatement.ToString()))
            {
                sqlDatabase.AddInParameter(selectCommand, "@ITD", DbType.Boolean, criteria.Itd);
                sqlDatabase.AddInParameter(selectCommand, "@CategoryId", DbType.Guid, criteria.CategoryId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(sqlDatabase.ExecuteReader(selectCommand)))
                {
                    while (dataReader.Read())
                    {
                        // ChildCount is read as an Int32, which matches the integer result of
                        // COUNT in SQL Server.
                        Add(new NameValuePair(dataReader.GetGuid("CategoryId"), new Result(dataReader.GetString("Name"), dataReader.GetInt32("ChildCount"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #region Criteria

        [Serializable]
        protected internal class CriteriaGetCategories : CPCriteriaBase<CriteriaGetCategories>
        {
            public static readonly PropertyInfo<Guid?> CategoryIdProperty = RegisterProperty<Guid?>(c => c.CategoryId);

            internal Guid? CategoryId
            {
                get { return ReadProperty(CategoryIdProperty); }
                set { LoadProperty(CategoryIdProperty, value); }
            }
            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }

            internal CriteriaGetCategories() { }
            internal CriteriaGetCategories(Guid? CategoryId, bool Itd)
            {
                this.CategoryId = CategoryId;
                this.Itd = Itd;
            }
        }

        [Serializable]
        protected internal class CriteriaGetCategoryChildren : CPCriteriaBase<CriteriaGetCategoryChildren>
        {
            public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);

            internal Guid CategoryId
            {
                get { return ReadProperty(CategoryIdProperty); }
                set { LoadProperty(CategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }

            internal CriteriaGetCategoryChildren() { }
            internal CriteriaGetCategoryChildren(System.Guid CategoryId, bool Itd)
            {
                this.CategoryId = CategoryId;
                this.Itd = Itd;
            }
        }
        #endregion
        #region Result Class

        /// <summary>
        /// Read-only value for one category. CategoryName holds the Name column.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            public static readonly PropertyInfo<string> CategoryNameProperty = RegisterProperty<string>(c => c.CategoryName);

            public string CategoryName
            {
                get { return ReadProperty(CategoryNameProperty); }
                set { LoadProperty(CategoryNameProperty, value); }
            }

            /// <summary>
            /// Number of child categories. It is 0 for every row from GetCategories, so it is
            /// meaningful only for results from GetCategoryChildren.
            /// </summary>
            public static readonly PropertyInfo<int> ChildCountProperty = RegisterProperty<int>(c => c.ChildCount);

            public int ChildCount
            {
                get { return ReadProperty(ChildCountProperty); }
                set { LoadProperty(ChildCountProperty, value); }
            }

            public Result() 
            {
            }

            public Result(string CategoryName, int ChildCount)
            {
                this.CategoryName = CategoryName;
                this.ChildCount = ChildCount;
            }
        }
        #endregion
    }
    #endregion

    #region CompetitorKnowledgeNameValueList

    /// <summary>
    /// Each pair maps an AttachmentId to a Result describing one attachment and its creator, as
    /// returned by the GetAttachmentsForProfile stored procedure.
    /// </summary>
    [Serializable]
    public class CompetitorKnowledgeNameValueList : CPNameValueListBase<Guid, CompetitorKnowledgeNameValueList.Result>
    {
        /// <summary>
        /// The factory takes ResourceId before CompetitorId, but the criteria constructor expects
        /// CompetitorId first. The arguments are swapped here so that each value lands in the right
        /// property.
        /// </summary>
        public static CompetitorKnowledgeNameValueList GetKnowledge(Guid ResourceId, Guid CompetitorId, string ItemType, bool itd)
        {
            return DataPortal.Fetch<CompetitorKnowledgeNameValueList>(new CriteriaGetKnowledgeItems(CompetitorId, ResourceId, ItemType, itd));
        }
        #region Server Code

        /// <summary>
        /// Calls the stored procedure with the resource, the type string and the competitor Id. itd
        /// is kept in the criteria but not sent as a parameter.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetKnowledgeItems criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();

            // CompetitorId is bound to the parameter named @Id, and the criteria's Type string is
            // bound to @Type.
            using (DbCommand selectCommand = CPUtilities.GetStoredProcCommand(sqlDatabase, "GetAttachmentsForProfile"))
            {
                sqlDatabase.AddInParameter(selectCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                sqlDatabase.AddInParameter(selectCommand, "@Type", DbType.String, criteria.Type);
                sqlDatabase.AddInParameter(selectCommand, "@Id", DbType.Guid, criteria.CompetitorId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(sqlDatabase.ExecuteReader(selectCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The Name and AlternateName columns become CreatedByName and
                        // CreatedByAlternateName, so they describe the creator rather than the
                        // attachment.
                        Add(new NameValuePair(dataReader.GetGuid("AttachmentId"), new Result(dataReader.GetString("Title"), dataReader.GetString("FileDescription"), dataReader.GetGuid("CreatedBy"), dataReader.GetString("Name"), dataReader.GetString("AlternateName"), dataReader.GetSmartDate("CreatedOn"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #region Criteria

        /// <summary>
        /// Carries the competitor, resource, item type and ITD flag to the data portal. Its type
        /// selects the one DataPortal_Fetch overload of this list.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetKnowledgeItems : CPCriteriaBase<CriteriaGetKnowledgeItems>
        {
            public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(c => c.CompetitorId);

            internal Guid CompetitorId
            {
                get { return ReadProperty(CompetitorIdProperty); }
                set { LoadProperty(CompetitorIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);

            internal string Type
            {
                get { return ReadProperty(TypeProperty); }
                set { LoadProperty(TypeProperty, value); }
            }

            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }

            internal CriteriaGetKnowledgeItems() { }
            internal CriteriaGetKnowledgeItems(Guid CompetitorId, Guid ResourceId, string Type, bool Itd)
            {
                this.CompetitorId = CompetitorId;
                this.ResourceId = ResourceId;
                this.Type = Type;
                this.Itd = Itd;
            }
        }
        #endregion
        #region Result Class

        /// <summary>
        /// Unlike the other Result classes in this file, this one uses plain auto-properties rather
        /// than registered CSLA properties, so none of its values pass through ReadProperty or
        /// LoadProperty.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            public string Title { get; set; }

            public string FileDescription { get; set; }

            public Guid CreatedBy { get; set; }

            public string CreatedByName { get; set; }

            public string CreatedByAlternateName { get; set; }

            public SmartDate CreatedOn { get; set; }

            public Result()
            {
            }

            /// <summary>
            /// The parameter ItemTitle is stored in Title. The other five parameters map to the
            /// properties of the same names.
            /// </summary>
            public Result(string ItemTitle, string FileDescription, Guid CreatedBy, string CreatedByName, string CreatedByAlternateName, SmartDate CreatedOn)
            {
                this.Title = ItemTitle;
                this.FileDescription = FileDescription;
                this.CreatedBy = CreatedBy;
                this.CreatedByName = CreatedByName;
                this.CreatedByAlternateName = CreatedByAlternateName;
                this.CreatedOn = CreatedOn;
            }
        }
        #endregion
    }
    #endregion
}
