/*
 * Builds the list of project phases a resource may choose as portfolio criteria, keyed by the
 * phase code, which is read as a Guid. GetList passes the resource id to the data portal in a
 * SingleCriteria, and DataPortal_Fetch runs one SQL text of three UNIONed queries, each limited to
 * phases not flagged deleted and to lookup rows for the PROJECTPHASE table. Two branches depend on
 * the resource's current work group memberships; the third ignores the resource. Each row becomes
 * a Result stored under its code, in description order.
 */
using System;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class PortfolioItemCriteriaProjectPhaseNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaProjectPhaseNameValueList.Result>
    {
        public static PortfolioItemCriteriaProjectPhaseNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<PortfolioItemCriteriaProjectPhaseNameValueList>(new SingleCriteria<Guid>(resourceId));
        }

        #region Data Access
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // Notifications stay off until the list is filled and sealed, so binding sees one
            // finished list rather than one change per row.
            this.RaiseListChangedEvents = false;
            // Add is refused on a read-only CSLA list, so the list is opened here and sealed again
            // after the loop.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder(1024);
            // First branch: codes in work-group lookups for work groups the resource currently
            // belongs to (historical = 0), further limited to those whose global work group is one
            // of the resource's current work groups' global groups.
            sql.AppendLine("SELECT DISTINCT c.code, ");
            sql.AppendLine("                c.DESCRIPTION ");
            sql.AppendLine("FROM   projectphase c, ");
            sql.AppendLine("       workgrouplookup w ");
            sql.AppendLine("WHERE  w.globalworkgroupid IN (SELECT DISTINCT globalworkgroupid ");
            sql.AppendLine("                               FROM   workgrouplookup ");
            sql.AppendLine("                               WHERE  workgroupid IN (SELECT workgroupid ");
            sql.AppendLine("                                                      FROM   workgroupmember ");
            sql.AppendLine("                                                      WHERE  historical = 0 ");
            sql.AppendLine("                                                             AND resourceid = @ResourceId) ");
            sql.AppendLine("                              ) ");
            sql.AppendLine("       AND w.workgroupid IN (SELECT workgroupid ");
            sql.AppendLine("                             FROM   workgroupmember ");
            sql.AppendLine("                             WHERE  historical = 0 ");
            sql.AppendLine("                                    AND resourceid = @ResourceId) ");
            // The lookup table's id is found by an upper-cased name match, so a name stored as
            // projectphase or ProjectPhase still matches; the subquery must return at most one row
            // or the comparison fails.
            sql.AppendLine("       AND w.tableid = (SELECT tableid ");
            sql.AppendLine("                        FROM   tablename ");
            sql.AppendLine("                        WHERE  UPPER(name) = 'PROJECTPHASE' ");
            sql.AppendLine("                               AND name IS NOT NULL) ");
            sql.AppendLine("       AND w.code = c.code ");
            sql.AppendLine("       AND c.deleted = 0 ");
            // UNION drops rows repeated across branches, so a phase reachable both through a work
            // group and through the system lookup is listed once.
            sql.AppendLine("UNION ");
            // Second branch: codes in global work-group lookups for the global groups of the
            // resource's current work groups, with no check on the individual work group.
            sql.AppendLine("SELECT DISTINCT c.code, ");
            sql.AppendLine("                c.DESCRIPTION ");
            sql.AppendLine("FROM   projectphase c, ");
            sql.AppendLine("       globalworkgrouplookup g ");
            sql.AppendLine("WHERE  g.globalworkgroupid IN (SELECT DISTINCT globalworkgroupid ");
            sql.AppendLine("                               FROM   workgrouplookup ");
            sql.AppendLine("                               WHERE  workgroupid IN (SELECT workgroupid ");
            sql.AppendLine("                                                      FROM   workgroupmember ");
            sql.AppendLine("                                                      WHERE  historical = 0 ");
            sql.AppendLine("                                                             AND resourceid = @ResourceId) ");
            sql.AppendLine("                              ) ");
            sql.AppendLine("       AND g.tableid = (SELECT tableid ");
            sql.AppendLine("                        FROM   tablename ");
            sql.AppendLine("                        WHERE  UPPER(name) = 'PROJECTPHASE' ");
            sql.AppendLine("                               AND name IS NOT NULL) ");
            sql.AppendLine("       AND g.code = c.code ");
            sql.AppendLine("       AND c.deleted = 0 ");
            sql.AppendLine("UNION ");
            // Third branch: system-wide lookup codes for project phases, independent of
            // @ResourceId. A resource with no current membership rows gets nothing from the first
            // two branches and sees only these phases.
            sql.AppendLine("SELECT DISTINCT c.code, ");
            sql.AppendLine("                c.DESCRIPTION ");
            sql.AppendLine("FROM   projectphase c, ");
            sql.AppendLine("       systemlookup s ");
            sql.AppendLine("WHERE  s.tableid = (SELECT tableid ");
            sql.AppendLine("                    FROM   tablename ");
            sql.AppendLine("                    WHERE  UPPER(name) = 'PROJECTPHASE' ");
            sql.AppendLine("                           AND name IS NOT NULL) ");
            sql.AppendLine("       AND s.code = c.code ");
            sql.AppendLine("       AND c.deleted = 0 ");
            // With UNION, ORDER BY applies to the combined result, so the whole list is sorted by
            // description.
            sql.AppendLine("ORDER  BY DESCRIPTION ");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // One parameter value serves every @ResourceId reference in the text, four in all.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The reader is asked for Code and Description while the SQL aliases are
                        // code and DESCRIPTION; the code column must hold Guid values for GetGuid
                        // to succeed.
                        this.Add(new NameValuePair(dr.GetGuid("Code"), new Result(dr.GetGuid("Code"), dr.GetString("Description"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// One phase row; values are set through private setters from the two-argument constructor
        /// only.
        /// </summary>
        [Serializable]public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public Guid Code
            {
                get { return GetProperty(CodeProperty); }
                private set { LoadProperty(CodeProperty, value); }
            }

            public string Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }
            #endregion

            #region Constructors
            public Result()
            { }

            public Result(Guid code, string description)
            {
                Code = code;
                Description = description;
            }
            #endregion

            #region Business Methods
            public static readonly PropertyInfo<Guid> CodeProperty = RegisterProperty<Guid>(c => c.Code);
            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            #endregion
        }
    
    }
}
