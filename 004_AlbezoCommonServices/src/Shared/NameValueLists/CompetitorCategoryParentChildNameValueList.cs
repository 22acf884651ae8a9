/*
 * Loads competitor categories from the CompetitorCategory table into a read-only name/value list
 * keyed by category Guid. Each public static factory wraps its arguments in a criteria object and
 * hands it to the CSLA DataPortal, which calls the DataPortal_Fetch overload whose parameter type
 * matches that criteria. Both fetch methods build a parameterized SQL query, read each row, and
 * add a pair whose value is a Result holding the category name, the parent's id and name, and a
 * count of child relations. One fetch returns every non-deleted category for a given ITD flag, and
 * the other returns only those whose ParentCategoryId matches a given id.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using System.Web;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Logging;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// CompetitorCategoryParentChildNameValueList class.
    /// </summary>
    [Serializable()]
    public class CompetitorCategoryParentChildNameValueList : CPNameValueListBase<Guid, CompetitorCategoryParentChildNameValueList.Result>
    {
        #region Method

        /// <summary>
        /// Get Categories list
        /// </summary>
        public static CompetitorCategoryParentChildNameValueList GetCategories(bool itd)
        {

            // The CriteriaGetCategories type routes this call to the first DataPortal_Fetch
            // overload, and the list that comes back has already been locked read-only by that
            // fetch.
            return DataPortal.Fetch<CompetitorCategoryParentChildNameValueList>(
                new CriteriaGetCategories(itd));
        }

        /// <summary>
        /// Get Competitors Child Categories
        /// </summary>
        public static CompetitorCategoryParentChildNameValueList GetCompetitorChildCategories(Guid CategoryId , bool Itd)
        {
            // CategoryId names the parent whose direct children are wanted; the second fetch binds
            // it to @ParentCategoryId.
            return DataPortal.Fetch<CompetitorCategoryParentChildNameValueList>(
                new CriteriaGetCompetitorChildCategories(CategoryId,Itd));
        }

        /// <summary>
        /// Data portal fetch
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCategories criteria)
        {
            // Events are suppressed and the read-only lock is lifted so the Add calls below can
            // fill the list without a change notification per row; the fetch restores both, in
            // reverse order, once the reader is exhausted.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder selectText = new StringBuilder();
            selectText.Append("SELECT cc.CategoryId, ");
            selectText.Append("       cc.[Name]  CategoryName, ");
            selectText.Append("       cc.ParentCategoryId,  ");
            selectText.Append("       c.[Name] As ParentCategoryName, ");
            // This correlated subquery counts, for each category, the rows in
            // CompetitorCategoryRelation that name it as parent, so a category referenced by two
            // relation rows gets ChildCount 2 and one with none gets 0. The count comes from the
            // relation table, not from the ParentCategoryId column used for the parent join.
            selectText.Append("(Select COUNT(cr.ParentCompetitorCategoryId) FROM CompetitorCategoryRelation cr WHERE cc.CategoryId = cr.ParentCompetitorCategoryId) as ChildCount ");
            selectText.Append("FROM   CompetitorCategory cc WITH (NOLOCK) ");
            // The LEFT OUTER JOIN keeps categories that have no parent or whose parent is marked
            // deleted, because the deleted test sits in the join condition rather than the WHERE
            // clause; for those rows the parent name column is null.
            selectText.Append("LEFT OUTER JOIN CompetitorCategory c WITH (NOLOCK) ON cc.ParentCategoryId = c.CategoryId AND c.deleted = 0 ");
            selectText.Append("WHERE  cc.Deleted = 0 AND cc.ITD = @ITD  ORDER BY cc.[Name]");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, selectText.ToString()))
            {
                // The flag is bound as a parameter rather than concatenated into the text, and it
                // is compared with the cc.ITD column only.
                db.AddInParameter(command, "@ITD", DbType.Boolean, criteria.Itd);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // The CategoryId column becomes the pair's key, and rows are added in the
                        // query's order by category name.
                        Add(new NameValuePair(
                            dr.GetGuid("CategoryId"),
                            new Result(
                                dr.GetString("CategoryName"),
                                dr.GetGuid("ParentCategoryId"),
                                dr.GetString("ParentCategoryName"),
                                dr.GetInt32("ChildCount"))
                                ));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Data portal fetch
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCompetitorChildCategories criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder selectText = new StringBuilder();
            selectText.Append("SELECT cc.CategoryId, ");
            selectText.Append("       cc.[Name] CategoryName, ");
            selectText.Append("       cc.ParentCategoryId,  ");
            selectText.Append("       c.Name As ParentCategoryName, ");
            selectText.Append("(Select COUNT(cr.ParentCompetitorCategoryId) FROM CompetitorCategoryRelation cr WHERE cc.CategoryId = cr.ParentCompetitorCategoryId) as ChildCount ");
            selectText.Append("FROM   CompetitorCategory cc WITH (NOLOCK) ");
            selectText.Append("LEFT OUTER JOIN CompetitorCategory c WITH (NOLOCK) ON cc.ParentCategoryId = c.CategoryId AND c.deleted = 0 ");
            // This is the first query plus a ParentCategoryId filter, so only direct children are
            // returned and grandchildren are not. The parent name is still null when that parent
            // is marked deleted, because of the join condition.
            selectText.Append("WHERE  cc.Deleted = 0 AND cc.ParentCategoryId = @ParentCategoryId AND cc.ITD = @ITD ORDER BY cc.[Name] ");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, selectText.ToString()))
            {
                // Both parameters must be added, because the query text references
                // @ParentCategoryId and @ITD by name.
                db.AddInParameter(command, "@ParentCategoryId", DbType.Guid, criteria.CategoryId);
                db.AddInParameter(command, "@ITD", DbType.Boolean, criteria.Itd);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(
                            dr.GetGuid("CategoryId"),
                            new Result(
                                dr.GetString("CategoryName"),
                                dr.GetGuid("ParentCategoryId"),
                                dr.GetString("ParentCategoryName"),
                                dr.GetInt32("ChildCount"))
                                ));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Carries the ITD flag for the all-categories fetch. Its type alone decides which
        /// DataPortal_Fetch overload the data portal calls.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCategories : CPCriteriaBase<CriteriaGetCategories>
        {
            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }
            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            /// <summary>
            /// The parameterless constructor lets CSLA serialization create the criteria without
            /// arguments; callers use the one-argument form.
            /// </summary>
            internal CriteriaGetCategories() { }

            internal CriteriaGetCategories(bool Itd)
            {
                this.Itd = Itd;
            }
        }

        /// <summary>
        /// Carries the parent category id and the ITD flag for the child-category fetch, again as
        /// CSLA registered properties so both values travel through the data portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCompetitorChildCategories : CPCriteriaBase<CriteriaGetCompetitorChildCategories>
        {
            internal Guid CategoryId
            {
                get { return ReadProperty(CategoryIdProperty); }
                set { LoadProperty(CategoryIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);

            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }
            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            internal CriteriaGetCompetitorChildCategories() { }

            internal CriteriaGetCompetitorChildCategories(Guid CategoryId, bool Itd)
            {
                this.CategoryId = CategoryId;
                this.Itd = Itd;
            }
        }
        /// <summary>
        /// Holds a competitor id and the ITD flag in the same registered-property form as the other
        /// two criteria classes.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCompetitorCategories : CPCriteriaBase<CriteriaGetCompetitorCategories>
        {
            internal Guid CompetitorId
            {
                get { return ReadProperty(CompetitorIdProperty); }
                set { LoadProperty(CompetitorIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(c => c.CompetitorId);

            internal bool Itd
            {
                get { return ReadProperty(ItdProperty); }
                set { LoadProperty(ItdProperty, value); }
            }
            public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);

            internal CriteriaGetCompetitorCategories() { }

            internal CriteriaGetCompetitorCategories(Guid CompetitorId, bool Itd)
            {
                this.CompetitorId = CompetitorId;
                this.Itd = Itd;
            }
        }
        #endregion
        

        /// <summary>
        /// This is the value half of each pair. Its setters call LoadProperty, which stores values
        /// directly without CSLA authorization or business-rule checks.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            public string CategoryName
            {
                get { return ReadProperty(CategoryNameProperty); }
                set { LoadProperty(CategoryNameProperty, value); }
            }
            public static readonly PropertyInfo<string> CategoryNameProperty = RegisterProperty<string>(c => c.CategoryName);

            public int ChildCount
            {
                get { return ReadProperty(ChildCountProperty); }
                set { LoadProperty(ChildCountProperty, value); }
            }
            public static readonly PropertyInfo<int> ChildCountProperty = RegisterProperty<int>(c => c.ChildCount);

            public Guid ParentCategoryId
            {
                get { return ReadProperty(ParentCategoryIdProperty); }
                set { LoadProperty(ParentCategoryIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ParentCategoryIdProperty = RegisterProperty<Guid>(c => c.ParentCategoryId);

            public string ParentCategoryName
            {
                get { return ReadProperty(ParentCategoryNameProperty); }
                set { LoadProperty(ParentCategoryNameProperty, value); }
            }
            public static readonly PropertyInfo<string> ParentCategoryNameProperty = RegisterProperty<string>(c => c.ParentCategoryName);

            public Result() { }

            /// <summary>
            /// Parameters are positional, so the parent id must come before the parent name and the
            /// count last; both fetch methods pass the columns in that order.
            /// </summary>
            public Result(
                string CategoryName,
                Guid ParentCategoryId,
                string ParentCategoryName,
                int ChildCount
                )
            {
                this.CategoryName = CategoryName;
                this.ChildCount = ChildCount;
                this.ParentCategoryId = ParentCategoryId;
                this.ParentCategoryName = ParentCategoryName;            
            }
        }
    }
}
