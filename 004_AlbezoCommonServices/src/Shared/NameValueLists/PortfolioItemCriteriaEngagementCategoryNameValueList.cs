/*
 * Builds a read-only list of line-of-business codes and descriptions available to one resource,
 * keyed by code. GetList wraps the resource id in a SingleCriteria for the CSLA data portal, which
 * runs DataPortal_Fetch. The fetch sends one SQL statement that unions three sources of codes:
 * workgroup lookups, global workgroup lookups and system lookups. Each source is limited to
 * non-deleted line-of-business rows, and one pair is added per returned row.
 */
using System;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name Value List for PortfolioItemCriteriaEngagementCategory
    /// </summary>
    [Serializable]
    public class PortfolioItemCriteriaEngagementCategoryNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaEngagementCategoryNameValueList.Result>
    {
        /// <summary>
        /// Get the name value list
        /// </summary>
        /// <param name="resourceId">resourceId</param>
        public static PortfolioItemCriteriaEngagementCategoryNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<PortfolioItemCriteriaEngagementCategoryNameValueList>(new SingleCriteria<Guid>(resourceId));
        }

        /// <summary>
        /// Gets the names and keys
        /// </summary>
        /// <param name="criteria">Criteria</param>
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // Unlocks the read-only list and silences change events for the load; both are
            // restored at the end.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder(1024);
            // First part: codes from workgroup lookup rows whose workgroup the resource currently
            // belongs to (historical = 0) and whose global workgroup is one reached through those
            // same memberships.
            sql.AppendLine(@"SELECT DISTINCT c.code, ");
            sql.AppendLine(@"                c.DESCRIPTION ");
            sql.AppendLine(@"FROM   lineofbusiness c WITH (NOLOCK), ");
            sql.AppendLine(@"       workgrouplookup w WITH (NOLOCK) ");
            sql.AppendLine(@"WHERE  w.globalworkgroupid IN (SELECT DISTINCT globalworkgroupid ");
            sql.AppendLine(@"                               FROM   workgrouplookup WITH (NOLOCK) ");
            sql.AppendLine(@"                               WHERE  workgroupid IN (SELECT workgroupid ");
            sql.AppendLine(@"                                                      FROM   workgroupmember WITH (NOLOCK) ");
            sql.AppendLine(@"                                                      WHERE  historical = 0 ");
            sql.AppendLine(@"                                                             AND resourceid = @ResourceId) ");
            sql.AppendLine(@"                              ) ");
            sql.AppendLine(@"       AND w.workgroupid IN (SELECT workgroupid ");
            sql.AppendLine(@"                             FROM   workgroupmember WITH (NOLOCK) ");
            sql.AppendLine(@"                             WHERE  historical = 0 ");
            sql.AppendLine(@"                                    AND resourceid = @ResourceId) ");
            // The = comparison needs this subquery to return at most one tableid. Upper makes the
            // name match case-insensitive, and if no row matches, the comparison is not true and
            // this part returns nothing.
            sql.AppendLine(@"       AND w.tableid = (SELECT tableid ");
            sql.AppendLine(@"                        FROM   tablename WITH (NOLOCK) ");
            sql.AppendLine(@"                        WHERE  Upper(name) = 'LINEOFBUSINESS' ");
            sql.AppendLine(@"                               AND name IS NOT NULL) ");
            // Matching on code ties each lookup row to its line-of-business row; deleted
            // line-of-business rows are dropped here and in both other parts.
            sql.AppendLine(@"       AND w.code = c.code ");
            sql.AppendLine(@"       AND c.deleted = 0 ");
            // UNION removes duplicate rows across the three parts, so a code found through several
            // sources appears once as long as its description is the same.
            sql.AppendLine(@"UNION ");
            // Second part: codes attached to the global workgroups of the resource's current
            // workgroups, without requiring a matching row in workgrouplookup.
            sql.AppendLine(@"SELECT DISTINCT c.code, ");
            sql.AppendLine(@"                c.DESCRIPTION ");
            sql.AppendLine(@"FROM   lineofbusiness c WITH (NOLOCK), ");
            sql.AppendLine(@"       globalworkgrouplookup g WITH (NOLOCK) ");
            sql.AppendLine(@"WHERE  g.globalworkgroupid IN (SELECT DISTINCT globalworkgroupid ");
            sql.AppendLine(@"                               FROM   workgrouplookup WITH (NOLOCK) ");
            sql.AppendLine(@"                               WHERE  workgroupid IN (SELECT workgroupid ");
            sql.AppendLine(@"                                                      FROM   workgroupmember WITH (NOLOCK) ");
            sql.AppendLine(@"                                                      WHERE  historical = 0 ");
            sql.AppendLine(@"                                                             AND resourceid = @ResourceId) ");
            sql.AppendLine(@"                              ) ");
            sql.AppendLine(@"       AND g.tableid = (SELECT tableid ");
            sql.AppendLine(@"                        FROM   tablename WITH (NOLOCK) ");
            sql.AppendLine(@"                        WHERE  Upper(name) = 'LINEOFBUSINESS' ");
            sql.AppendLine(@"                               AND name IS NOT NULL) ");
            sql.AppendLine(@"       AND g.code = c.code ");
            sql.AppendLine(@"       AND c.deleted = 0 ");
            sql.AppendLine(@"UNION ");
            // Third part: codes from system lookups, which do not depend on the resource. A
            // resource with no current workgroup memberships still receives these codes.
            sql.AppendLine(@"SELECT DISTINCT c.code, ");
            sql.AppendLine(@"                c.DESCRIPTION ");
            sql.AppendLine(@"FROM   lineofbusiness c WITH (nolock), ");
            sql.AppendLine(@"       systemlookup s WITH (nolock) ");
            sql.AppendLine(@"WHERE  s.tableid = (SELECT tableid ");
            sql.AppendLine(@"                    FROM   tablename WITH (NOLOCK) ");
            sql.AppendLine(@"                    WHERE  Upper(name) = 'LINEOFBUSINESS' ");
            sql.AppendLine(@"                           AND name IS NOT NULL) ");
            sql.AppendLine(@"       AND s.code = c.code ");
            // The statement has no ORDER BY, so the list follows whatever order the database
            // returns.
            sql.AppendLine(@"       AND c.deleted = 0 ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // Every @ResourceId in the three parts binds to this one value, the resource id
                // passed to GetList.
                db.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, criteria.Value);

                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // Code is read as a Guid and used both as the key and inside the Result. A
                        // code returned with two different descriptions survives the UNION as two
                        // rows and yields two pairs with the same key.
                        Add(new NameValuePair(dataReader.GetGuid("Code"), new Result(
                            dataReader.GetGuid("Code"),
                            dataReader.GetString("Description")
                        )));
                    }
                }
            }

            // Relocks the list and turns notifications back on after the last row.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #region Result
        /// <summary>
        /// Represents a row of results
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Code and Description are registered under the names from their lambdas. GetProperty
            /// applies CSLA read authorization, while LoadProperty in the private setters runs no
            /// rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> CodeProperty = RegisterProperty<Guid>(c => c.Code);
            /// <summary> Gets or sets the Code </summary>
            public Guid Code
            {
                get { return GetProperty(CodeProperty); }
                private set { LoadProperty(CodeProperty, value); }
            }

            public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
            /// <summary> Gets or sets the Description </summary>
            public String Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }

            public Result()
            {
                /* Default initialization */
            }

            /// <summary>
            /// Values are set only here, through the private setters; the fetch passes the Code
            /// column first, then Description.
            /// </summary>
            public Result(Guid code, string description)
            {
                Code = code;
                Description = description;
            }
        }
        #endregion
    }
}
