/*
 * Loads a read-only lookup of assignment targets, employee resources and queues, keyed by their
 * Guid, each paired with an AssignmentResult holding the id text, display name and a type marker.
 * Each static factory packs its arguments into a criteria object and calls DataPortal.Fetch, which
 * runs the DataPortal_Fetch overload whose parameter type matches that criteria. Both fetches read
 * the alternate-name separator from the ServerSettingsInfo in the global context, build a SQL
 * string, bind parameters and add one entry per row read. While rows are added the list is
 * writable and raises no change events; both are restored once the reader is done.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class AssignmentNameValueList : CPNameValueListBase<Guid, AssignmentNameValueList.AssignmentResult>
    {
        #region Factory Methods

        /// <summary>
        /// Runs the filtered search; the query keeps up to maxRecords + 1 rows, so a maxRecords of
        /// 50 can give a list of 51 entries. searchString goes to LIKE unchanged with '|' as escape
        /// character, so the caller supplies any wildcards and escapes.
        /// </summary>
        public static AssignmentNameValueList GetAssignments(Guid resourceId, Guid requestId, Guid helpDeskId, Guid projectId, int accessType, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<AssignmentNameValueList>(new CriteriaGetAssignments(resourceId, requestId, helpDeskId, projectId, accessType, searchString, maxRecords));
        }

        /// <summary>
        /// Looks the id up in both the resource and queue tables with no other filter, so the list
        /// holds the matching rows and is empty when neither table has the id.
        /// </summary>
        public static AssignmentNameValueList GetAssignmentById(Guid assignmentId)
        {
            return DataPortal.Fetch<AssignmentNameValueList>(new CriteriaGetAssignment(assignmentId));
        }
        #endregion

        #region Data Access
        protected void DataPortal_Fetch(CriteriaGetAssignments criteria)
        {
            // ServerSettingsInfo must already be in ApplicationContext.GlobalContext under this
            // key; if it is absent the cast yields null and reading AlternateNameSeparator below
            // throws.
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];

            // Events are switched off and the list unlocked so the Add calls in the read loop are
            // allowed and do not raise a change event per row.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // TOP is applied to the outer select after ORDER BY ResourceType, ResourceName; since
            // '-1' sorts before '-2', resources fill the limit before any queue does.
            sb.Append("SELECT   TOP ( @MaxRecords ");
            sb.Append("                 + 1 ) * ");
            // First branch: non-deleted employees ('E') with a current (non-historical) workgroup
            // membership who hold feature 'MRQ' directly through ResourceFeature.
            sb.Append("FROM     (SELECT DISTINCT r.ResourceId AS ResourceId, ");
            sb.Append("                          CASE  ");
            // Display name is Name + separator + trimmed AlternateName only when the alternate
            // name is not blank and the separator is not empty; with Name "N", separator " / " and
            // AlternateName "  A" it gives "N / A". A NULL separator makes the test unknown, so
            // Name alone is used.
            sb.Append("                            WHEN Len(Ltrim(Isnull(r.AlternateName,''))) > 0 ");
            sb.Append("                                 AND @NameSep <> '' THEN r.Name ");
            sb.Append("                                                           + @NameSep ");
            sb.Append("                                                           + Ltrim(r.AlternateName) ");
            sb.Append("                            ELSE r.Name ");
            sb.Append("                          END AS ResourceName, ");
            sb.Append("                          '-1' ResourceType ");
            sb.Append("          FROM   Resources r WITH (NOLOCK), ");
            sb.Append("                 workgroupmember w WITH (NOLOCK), ");
            sb.Append("                 ResourceFeature rf WITH (NOLOCK) ");
            sb.Append("          WHERE  w.resourceId = r.resourceId ");
            sb.Append("                 AND w.historical = 0 ");
            sb.Append("                 AND r.deleted = 0x0 ");
            sb.Append("                 AND r.ResourceType IS NOT NULL ");
            sb.Append("                 AND r.ResourceType = 'E' ");
            sb.Append("                 AND r.ResourceId = rf.ResourceId ");
            sb.Append("                 AND rf.FeatureCode IS NOT NULL ");
            sb.Append("                 AND rf.FeatureCode = 'MRQ' ");
            // A row matches when either the name or the alternate name fits the pattern.
            sb.Append("                 AND (r.Name LIKE @SearchString ESCAPE '|' ");
            sb.Append("                       OR r.AlternateName LIKE @SearchString ESCAPE '|') ");
            // Only resources for which dbo.F_isreqavail returns exactly 2 for the given request,
            // help desk, project and access type are kept.
            sb.Append("                 AND dbo.F_isreqavail(r.resourceid,@RequestId,@HelpDeskId,@ProjectId, ");
            sb.Append("                                      @AccessType) = 2 ");
            // UNION drops duplicate rows, so an employee who has the feature both directly and
            // through a role appears once.
            sb.Append("          UNION  ");
            // Second branch: same filters as the first, but the 'MRQ' feature is reached through
            // ResourceRole and RoleFeature.
            sb.Append("          SELECT DISTINCT r1.ResourceId AS ResourceId, ");
            sb.Append("                          CASE  ");
            sb.Append("                            WHEN Len(Ltrim(Isnull(r1.AlternateName,''))) > 0 ");
            sb.Append("                                 AND @NameSep <> '' THEN r1.Name ");
            sb.Append("                                                           + @NameSep ");
            sb.Append("                                                           + Ltrim(r1.AlternateName) ");
            sb.Append("                            ELSE r1.Name ");
            sb.Append("                          END AS ResourceName, ");
            sb.Append("                          '-1' ResourceType ");
            sb.Append("          FROM   Resources r1 WITH (NOLOCK), ");
            sb.Append("                 workgroupmember w1 WITH (NOLOCK), ");
            sb.Append("                 ResourceRole rr1 WITH (NOLOCK), ");
            sb.Append("                 RoleFeature rf1 WITH (NOLOCK) ");
            sb.Append("          WHERE  w1.resourceId = r1.resourceId ");
            sb.Append("                 AND w1.historical = 0 ");
            sb.Append("                 AND r1.deleted = 0x0 ");
            sb.Append("                 AND r1.ResourceType IS NOT NULL ");
            sb.Append("                 AND r1.ResourceType = 'E' ");
            sb.Append("                 AND r1.ResourceId = rr1.ResourceId ");
            sb.Append("                 AND rr1.RoleId = rf1.RoleId ");
            sb.Append("                 AND rf1.FeatureCode IS NOT NULL ");
            sb.Append("                 AND rf1.FeatureCode = 'MRQ' ");
            sb.Append("                 AND (r1.Name LIKE @SearchString ESCAPE '|' ");
            sb.Append("                       OR r1.AlternateName LIKE @SearchString ESCAPE '|') ");
            sb.Append("                 AND dbo.F_isreqavail(r1.resourceid,@RequestId,@HelpDeskId,@ProjectId, ");
            sb.Append("                                      @AccessType) = 2 ");
            sb.Append("          UNION  ");
            // Third branch: non-deleted, named queues matching the search on QueueName only;
            // @ResourceId is used only here, passed to F_isreqavail with a NULL request, the queue
            // id in the project position and a fixed access type of 2, and any result above 0
            // keeps the queue.
            sb.Append("          SELECT q.QueueId AS ResourceId, ");
            sb.Append("                 q.QueueName AS ResourceName, ");
            sb.Append("                 '-2' ResourceType ");
            sb.Append("          FROM   [Queue] q WITH (NOLOCK) ");
            sb.Append("          WHERE  q.Deleted = 0x0 ");
            sb.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,@HelpDeskId,q.queueid,2) > 0 ");
            sb.Append("                 AND q.QueueName IS NOT NULL ");
            sb.Append("                 AND q.QueueName LIKE @SearchString ESCAPE '|') AS Assignments ");
            sb.Append("ORDER BY ResourceType, ");
            sb.Append("         ResourceName");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(command, "@RequestId", DbType.Guid, criteria.RequestId);
                database.AddInParameter(command, "@HelpDeskId", DbType.Guid, criteria.HelpDeskId);
                // When ProjectId is Guid.Empty the parameter is given null instead, so
                // F_isreqavail receives NULL for it; the other Guid parameters are passed as they
                // are even when empty.
                if (criteria.ProjectId == Guid.Empty)
                {
                    database.AddInParameter(command, "@ProjectId", DbType.Guid, null);
                }
                else
                {
                    database.AddInParameter(command, "@ProjectId", DbType.Guid, criteria.ProjectId);
                }
                database.AddInParameter(command, "@AccessType", DbType.Int32, criteria.AccessType);
                database.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                // The separator is bound on every call, so the display-name rule above follows the
                // current server setting.
                database.AddInParameter(command, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);
                database.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // The Guid key and AssignmentResult.ResourceId both come from the
                        // ResourceId column; ResourceType is '-1' for a resource row and '-2' for
                        // a queue row.
                        this.Add(new NameValuePair(reader.GetGuid("ResourceId"), new AssignmentResult(reader.GetGuid("ResourceId").ToString(), reader.GetString("ResourceName"), reader.GetString("ResourceType"))));
                    }
                }
            }
            // Lock the list and restore events only after the reader has been consumed, so callers
            // see a complete read-only list.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Single-id fetch: the Resources branch has none of the deleted, workgroup, feature,
        /// availability or search filters of the list search, and the Queue branch has none of its
        /// deleted, name or availability filters, so any row with that id is returned.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetAssignment criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT ResourceId, ");
            sb.Append("       CASE  ");
            // Same display-name rule as the list search, using the same separator setting.
            sb.Append("         WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
            sb.Append("              AND @NameSep <> '' THEN Name ");
            sb.Append("                                        + @NameSep ");
            sb.Append("                                        + Ltrim(AlternateName) ");
            sb.Append("         ELSE Name ");
            sb.Append("       END AS ResourceName, ");
            sb.Append("       '-1' ResourceType ");
            sb.Append("FROM   Resources WITH (NOLOCK) ");
            sb.Append("WHERE  ResourceId = @AssignmentId ");
            sb.Append("UNION ");
            sb.Append("SELECT QueueId AS ResourceId, ");
            sb.Append("       QueueName AS ResourceName, ");
            sb.Append("       '-2' ResourceType ");
            sb.Append("FROM   Queue WITH (NOLOCK) ");
            sb.Append("WHERE  QueueId = @AssignmentId");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // One id is bound once and compared against both ResourceId and QueueId.
                database.AddInParameter(command, "@AssignmentId", DbType.Guid, criteria.AssignmentId);
                database.AddInParameter(command, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Rows are added the same way as in the list search, so both fetches
                        // produce identical value shapes.
                        this.Add(new NameValuePair(reader.GetGuid("ResourceId"), new AssignmentResult(reader.GetGuid("ResourceId").ToString(), reader.GetString("ResourceName"), reader.GetString("ResourceType"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region CriteriaObjects
        /// <summary>
        /// Criteria for the by-id fetch; its single id is a registered CSLA property, so it travels
        /// with the criteria through the data portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAssignment : CPCriteriaBase<CriteriaGetAssignment>
        {
            public static readonly PropertyInfo<Guid> AssignmentIdProperty = RegisterProperty<Guid>(c => c.AssignmentId);
            internal Guid AssignmentId
            {
                get { return ReadProperty(AssignmentIdProperty); }
                set { LoadProperty(AssignmentIdProperty, value); }
            }

            internal CriteriaGetAssignment()
            {
            }

            /// <summary>
            /// Sets the property with LoadProperty, which stores the value directly.
            /// </summary>
            internal CriteriaGetAssignment(Guid assignmentId)
            {
                this.AssignmentId = assignmentId;
            }
        }

        /// <summary>
        /// Criteria for the list search, carrying the seven search inputs as registered CSLA
        /// properties that DataPortal_Fetch reads back when binding SQL parameters.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAssignments : CPCriteriaBase<CriteriaGetAssignments>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> HelpDeskIdProperty = RegisterProperty<Guid>(c => c.HelpDeskId);
            internal Guid HelpDeskId
            {
                get { return ReadProperty(HelpDeskIdProperty); }
                set { LoadProperty(HelpDeskIdProperty, value); }
            }

            /// <summary>
            /// Holds Guid.Empty when no project applies; the fetch turns that into a null
            /// parameter.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            /// <summary>
            /// Passed unchanged to F_isreqavail for both resource branches; the queue branch uses a
            /// fixed 2 instead.
            /// </summary>
            public static readonly PropertyInfo<int> AccessTypeProperty = RegisterProperty<int>(c => c.AccessType);
            internal int AccessType
            {
                get { return ReadProperty(AccessTypeProperty); }
                set { LoadProperty(AccessTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Row limit for the search; the query adds one to it in its TOP clause.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetAssignments()
            {

            }

            /// <summary>
            /// Copies each argument into its property with no checks, so null or empty values reach
            /// the query as given.
            /// </summary>
            internal CriteriaGetAssignments(Guid resourceId, Guid requestId, Guid helpDeskId, Guid projectId, int accessType, string searchString, int maxRecords)
            {
                this.ResourceId = resourceId;
                this.RequestId = requestId;
                this.HelpDeskId = helpDeskId;
                this.ProjectId = projectId;
                this.AccessType = accessType;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }
        #endregion

        #region Result Class
        /// <summary>
        /// Value stored for each key; every field is a string, with ResourceId the Guid text and
        /// ResourceType the '-1' or '-2' marker from the query.
        /// </summary>
        [Serializable()]
        public class AssignmentResult
        {
            public string ResourceId { get; set; }
            public string ResourceName { get; set; }
            public string ResourceType { get; set; }

            public AssignmentResult(string resourceId, string resourceName, string resourceType)
            {
                this.ResourceId = resourceId;
                this.ResourceName = resourceName;
                this.ResourceType = resourceType;
            }
        }
        #endregion
    }
}
