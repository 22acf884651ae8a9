/*
 * Holds the team rows of one project as a CSLA child list of ProjectTeamEntity, and exposes the
 * metadata for that entity type. The criteria fetch builds a single SELECT over ProjectTeam. Its
 * estimate and demand columns are chosen from the logged-in user's planning unit type, and every
 * other table is joined with LEFT OUTER JOIN. The list also carries an Xml string and a
 * SessionRequestId, which are kept as plain fields and copied explicitly during CSLA mobile
 * serialization. New items are created through the data portal with the parent ProjectEntity as
 * criteria.
 */
using System;
using System.Text;
using Csla.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Data;
using System.Data.Common;

namespace Albezo.BusinessServices.Project
{
    [Serializable()]
    public class ProjectTeamEntityList : CPBusinessListBase<ProjectTeamEntityList,ProjectTeamEntity>, IMetadata
    {

        #region MetaData
        /// <summary>
        /// Each read creates a new MetadataCache and looks up the entry keyed by the entity type
        /// name "ProjectTeamEntity".
        /// </summary>
        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get { return (new Albezo.CommonServices.MetaDataV2.MetadataCache()).Get(typeof(ProjectTeamEntity).Name); }
        }
        #endregion

        #region Properties

        /// <summary>
        /// These are plain fields rather than registered CSLA properties, so they survive mobile
        /// serialization only because OnGetState and OnSetState copy them.
        /// </summary>
        private string _xmlProperty;
        private Guid _sessionRequestIdProperty;

        public string Xml
        {
            get { return _xmlProperty; }
            set { _xmlProperty = value; }
        }

        public Guid SessionRequestId
        {
            get { return _sessionRequestIdProperty; }
            set { _sessionRequestIdProperty = value; }
        }

        #endregion

        #region Serialization


        /// <summary>
        /// The keys written here must match the keys read in OnSetState, or the values come back as
        /// defaults.
        /// </summary>
        protected override void OnGetState(Csla.Serialization.Mobile.SerializationInfo info)
        {
            base.OnGetState(info);
            info.AddValue("_xmlProperty", _xmlProperty);
            info.AddValue("_sessionRequestIdProperty", _sessionRequestIdProperty);
        }

        /// <summary>
        /// Both fields are restored before the base state is applied.
        /// </summary>
        protected override void OnSetState(Csla.Serialization.Mobile.SerializationInfo info)
        {
            _xmlProperty = info.GetValue<string>("_xmlProperty");
            _sessionRequestIdProperty = info.GetValue<Guid>("_sessionRequestIdProperty");
            base.OnSetState(info);
        }
        #endregion

        #region Constructor
        /// <summary>
        /// As a child list, it is saved through its parent rather than on its own.
        /// </summary>
        public ProjectTeamEntityList()
        {
            MarkAsChild();
        }
        #endregion

        #region Business Methods

        /// <summary>
        /// Creates a new value object specific to this list and add it to the collection.
        /// </summary>
        /// <returns></returns>
        public ProjectTeamEntity NewProjectTeamItem()
        {
            // Parent must be a ProjectEntity, or the cast throws; it is passed to the child's
            // create method as criteria.
            ProjectTeamEntity valueObject = DataPortal.CreateChild<ProjectTeamEntity>(new SingleCriteria<ProjectTeamEntity, ProjectEntity>((ProjectEntity)this.Parent));
            this.Add(valueObject);
            return valueObject;
        }

        internal static ProjectTeamEntityList NewList()
        {
            return new ProjectTeamEntityList();
        }

        /// <summary>
        /// Attempts to find an equal existing item in the Business Object
        /// </summary>
        /// <param name="id">The Guid identifier of the item to find</param>
        /// <returns>The existing item if found, or null</returns>
        public ProjectTeamEntity FindItemByProjectTeamId(Guid id)
        {
            // Scans the list in order and returns the first item whose ProjectTeamId equals the
            // id.
            foreach (ProjectTeamEntity valueObject in this)
            {
                if (valueObject.ProjectTeamId.Equals(id))
                {
                    return valueObject;
                }
            }
            return null;
        }

        public static ProjectTeamEntityList GetItems(Guid projectId)
        {
            return DataPortal.FetchChild<ProjectTeamEntityList>(new SingleCriteria<ProjectTeamEntityList, Guid>(projectId));
        }

        internal static ProjectTeamEntityList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectTeamEntityList>(reader);
        }

        /// <summary>
        /// The reader is not positioned yet; every remaining row becomes an item, with list-changed
        /// events suppressed while loading.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(ProjectTeamEntity.GetProjectTeamEntity(reader));
            }
            RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<ProjectTeamEntityList, Guid> criteria)
        {

            //Get PlanningUnitType 
            string oPlanningUnitType = string.Empty;
            // GlobalContext must hold "LoggedInUser" as a GUID string. If the entry is absent,
            // ToString throws; if the text is not a GUID, the Guid constructor throws.
            oPlanningUnitType = Shared.PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "PRJ");
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("SELECT   PT.ProjectTeamId,PT.ProjectId,PT.RequestId,PT.FunctionId,PT.BillingRoleId,PT.StartDate,PT.FinishDate, ");
            sbQuery.Append("         PT.ResourceId,PT.CreatedOn,PT.CreatedBy,PT.UpdatedOn,PT.UpdatedBy,PT.ProjectedResourceId,PT.RequestedResourceId, ");

                // Every branch aliases its column to EstimatedHours, so the entity reads one
                // column name whatever the unit type. For example, "D" produces "PT.EstimatedDays
                // EstimatedHours", "F" uses EstimatedFTE, and any other value keeps
                // EstimatedHours.
                if (oPlanningUnitType == "D")
                 {
                    sbQuery.Append("     PT.EstimatedDays EstimatedHours, ");
                 }
                 else if (oPlanningUnitType == "F")
                 {
                    sbQuery.Append("     PT.EstimatedFTE EstimatedHours, ");
                 }
                 else
                 {
                    sbQuery.Append("     PT.EstimatedHours, ");
                 }

            sbQuery.Append("         PT.Softbooked,PT.Comments,PT.Deleted,PT.ResPlanningUpdated,PT.UpdateAvailability,PT.BillingOfficeId, ");

                // The same selection for demand: DemandDays for "D", DemandFTE for "F", and
                // DemandHours otherwise, always returned as DemandHours.
                if (oPlanningUnitType == "D")
                {
                   sbQuery.Append("     PT.DemandDays DemandHours, ");
                }
                else if (oPlanningUnitType == "F")
                {
                   sbQuery.Append("     PT.DemandFTE DemandHours, ");
                }
                else
                {
                   sbQuery.Append("     PT.DemandHours, ");
                }

            // The three raw estimate columns are also returned under PT-prefixed aliases,
            // independent of the unit type chosen above.
            sbQuery.Append("         PT.EstimatedHours as PTEstimatedHours, PT.EstimatedDays as PTEstimatedDays, PT.EstimatedFTE as PTEstimatedFTE, ");
            sbQuery.Append("         createdBy.Name CreatedByName, ");
            sbQuery.Append("         createdBy.AlternateName CreatedByAlternateName, ");
            sbQuery.Append("         updatedBy.Name UpdatedByName, ");
            sbQuery.Append("         updatedBy.AlternateName UpdatedByAlternateName, ");
            // Rows without a request get the literal 's' as RequestNumber; the ORDER BY uses this
            // alias.
            sbQuery.Append("         IsNull(RQ.RequestNumber,'s') AS RequestNumber, ");
            sbQuery.Append("         RQ.Initiatorid, ");
            sbQuery.Append("         res1.Name InitiatorName, ");
            sbQuery.Append("         F.Name AS FunctionDescription, ");
            sbQuery.Append("         R.Name AS Resources, ");
            sbQuery.Append("         RR.Name AS RequestedResources, ");
            sbQuery.Append("         BR.DESCRIPTION AS BillingRole, ");
            // IsAssigned is true when a non-deleted task assignment on the same project, with a
            // non-empty resource id, names the same resource as the team row.
            sbQuery.Append("         CASE  ");
            sbQuery.Append("           WHEN EXISTS (SELECT TOP 1 * ");
            sbQuery.Append("                        FROM   taskassignment ta WITH (NOLOCK) ");
            sbQuery.Append("                        WHERE  ta.projectid = @ProjectId ");
            sbQuery.Append("                               AND ta.resourceid != '00000000-0000-0000-0000-000000000000' ");
            sbQuery.Append("                               AND pt.resourceid = ta.resourceid AND ta.Deleted = 0x0) THEN cast(1 AS BIT) ");
            sbQuery.Append("           ELSE cast(0 AS BIT) ");
            sbQuery.Append("         END IsAssigned, ");
            sbQuery.Append("         BO.DESCRIPTION AS BOName, ");
            sbQuery.Append("         RQ.CurrentStatus, ");
            sbQuery.Append("         [dbo].[F_GetResRqStatus](RQ.requestid) AS CurrentStatusDesc, ");
            sbQuery.Append("         isNull(pt.ProjectedResourceId,'00000000-0000-0000-0000-000000000000') ProjectedResourceId, ");
            sbQuery.Append("         ProjectedResource.Name ProjectedResourceName, ");
            sbQuery.Append("         R.ExemptFromResRequest ExemptFromResRequest ");
            // All joins are outer joins, so a team row with missing lookups is still returned,
            // with nulls in the joined name columns.
            sbQuery.Append("FROM     ProjectTeam PT WITH (NOLOCK) ");
            sbQuery.Append("         LEFT OUTER JOIN Resources R WITH (NOLOCK) ");
            sbQuery.Append("           ON R.ResourceId = PT.ResourceId ");
            sbQuery.Append("         LEFT OUTER JOIN Resources RR WITH (NOLOCK) ");
            sbQuery.Append("           ON RR.ResourceId = PT.RequestedResourceId ");
            sbQuery.Append("         LEFT OUTER JOIN ProjectedResourcesRequest RQ WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.RequestId = RQ.RequestId ");
            sbQuery.Append("         LEFT OUTER JOIN FunctionDescription F WITH (NOLOCK) ");
            sbQuery.Append("           ON F.FunctionId = PT.FunctionId ");
            sbQuery.Append("         LEFT OUTER JOIN BillingRole BR WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.BillingRoleId = BR.BillingRoleId ");
            sbQuery.Append("         LEFT OUTER JOIN BillingOffice BO WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.BillingOfficeId = BO.BillingOfficeId ");
            sbQuery.Append("         LEFT OUTER JOIN Resources res1 WITH (NOLOCK) ");
            sbQuery.Append("           ON RQ.Initiatorid = res1.ResourceId ");
            // The projected resource name is that of the resource on the PT.ProjectedResourceId slot.
            sbQuery.Append("         LEFT OUTER JOIN ProjectedResources PR WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.ProjectedResourceId = PR.ProjectedResourceId ");
            sbQuery.Append("         LEFT OUTER JOIN Resources ProjectedResource WITH (NOLOCK) ");
            sbQuery.Append("           ON PR.ResourceId = ProjectedResource.ResourceId ");
            sbQuery.Append("         LEFT OUTER JOIN Resources createdBy WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.createdBy = createdBy.ResourceId ");
            sbQuery.Append("         LEFT OUTER JOIN Resources updatedBy WITH (NOLOCK) ");
            sbQuery.Append("           ON PT.updatedBy = updatedBy.ResourceId ");
            // Only non-deleted team rows of the requested project are returned.
            sbQuery.Append("WHERE    PT.ProjectId = @ProjectId ");
            sbQuery.Append("         AND PT.Deleted = 0x0 ");
            // In SQL Server, null names sort first, so rows with no matching resource come before
            // named ones.
            sbQuery.Append("ORDER BY R.Name,RequestNumber ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
            {
                database.AddInParameter(command, "@ProjectId", DbType.Guid, criteria.Value);
                // The wrapped reader is disposed when loading ends; list-changed events are
                // suppressed while items are added.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(ProjectTeamEntity.GetProjectTeamEntity(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        #endregion

    }

}
