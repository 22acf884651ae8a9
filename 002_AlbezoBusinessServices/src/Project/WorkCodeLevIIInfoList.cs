/*
 * Loads a read-only list of second-level work code entries for one engagement, project and work
 * code group through the GetProjectTaxLevII stored procedure. The nested CriteriaGetLevel carries
 * the three ids through the CSLA data portal to Child_Fetch. Child_Fetch unlocks the list, adds
 * one WorkCodeLevIIInfo per returned row and locks the list again. The class's own NewList factory
 * only yields an empty list.
 */
#region Using Directives

using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;
#endregion

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// WorkCodeLevIIInfoList (read-only list),农<see cref="T:WorkCodeLevIIInfoList"/>
    /// </summary>

    [Serializable()]
    public class WorkCodeLevIIInfoList : CPReadOnlyListBase<WorkCodeLevIIInfoList, WorkCodeLevIIInfo>
    {
        #region Standard Factory Methods and Constructors

        internal static WorkCodeLevIIInfoList NewList()
        {
            return new WorkCodeLevIIInfoList();
        }

        #endregion

        #region Factory Methods

     

        #region Child Populate List Methods (Criteria)

        /// <summary>
        /// Serializable so the criteria can cross the data portal; each id is stored as a
        /// registered managed property rather than a plain field.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetLevel : CPCriteriaBase<CriteriaGetLevel>
        {
            #region Private Business Methods and Properties

            internal System.Guid EngagementId
            {
                get
                {
                    // ReadProperty and LoadProperty read and store the value directly in the
                    // managed field, without authorization checks or rule runs.
                    return ReadProperty(EngagementIdProperty);
                }

                set
                {
                    LoadProperty(EngagementIdProperty, value);
                }
            }

            internal System.Guid ProjectId
            {
                get
                {
                    return ReadProperty(ProjectIdProperty);
                }

                set
                {
                    LoadProperty(ProjectIdProperty, value);
                }
            }

            internal System.Guid WorkCodeGroupId
            {
                get
                {
                    return ReadProperty(WorkCodeGroupIdProperty);
                }

                set
                {
                    LoadProperty(WorkCodeGroupIdProperty, value);
                }
            }

            internal CriteriaGetLevel()
            { 
            
            }

            internal CriteriaGetLevel(
                System.Guid engagementId,
                System.Guid projectId,
                System.Guid WorkCodeGroupId) 
            {
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
                // The parameter has the same name as the property and shadows it, so the this.
                // prefix is what makes the value go into the property.
                this.WorkCodeGroupId = WorkCodeGroupId;
            }

            #endregion


            #region Doozer helpers

            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(c => c.ProjectId);
            /// <summary>
            /// RegisterProperty takes the property name from each lambda, and these keys are the
            /// ones the getters and setters above use.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> WorkCodeGroupIdProperty = RegisterProperty<System.Guid>(c => c.WorkCodeGroupId);


            #endregion
        }

        protected void Child_Fetch(CriteriaGetLevel criteria)
        {

            RaiseListChangedEvents = false;
            // The list is unlocked first because a read-only list rejects Add; it is locked again
            // after the reader is done.
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();


            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetProjectTaxLevII"))
            {
                
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    // The work code group id is passed in the procedure's @WorkLocationGroupId
                    // parameter. WorkLocationLevIIInfoList calls the same procedure, and the two
                    // lists send different @Type values: "W" here.
                    db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkCodeGroupId);
                    db.AddInParameter(cmd, "@Type", DbType.String, "W");
                
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {

                    // Each returned row becomes one WorkCodeLevIIInfo; with no rows the list stays
                    // empty but locked.
                    while (reader.Read())
                        this.Add(WorkCodeLevIIInfo.GetItem(reader));

                }
                
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #endregion
    }
}
