/*
 * Loads a read-only list of first-level work code entries for one engagement and project through
 * the GetProjectTaxLevI stored procedure. CriteriaGetLevel carries the two ids to Child_Fetch
 * through the CSLA data portal. Child_Fetch unlocks the list, adds one WorkCodeLevIInfo per row
 * and locks the list again. NewList, the class's only factory, yields an empty list.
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
    /// WorkCodeLevIInfoList (read-only list),农<see cref="T:WorkCodeLevIInfoList"/>
    /// </summary>

    [Serializable()]
    public class WorkCodeLevIInfoList : CPReadOnlyListBase<WorkCodeLevIInfoList, WorkCodeLevIInfo>
    {
        #region Standard Factory Methods and Constructors

        internal static WorkCodeLevIInfoList NewList()
        {
            return new WorkCodeLevIInfoList();
        }

        #endregion

        #region Factory Methods

       

        #region Child Populate List Methods (Criteria)

        /// <summary>
        /// Unlike the level II criteria, this carries no group id, only the engagement and project
        /// ids.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetLevel : CPCriteriaBase<CriteriaGetLevel>
        {
            #region Private Business Methods and Properties

            internal System.Guid EngagementId
            {
                get
                {
                    // Values are read and stored through the managed property fields registered
                    // below, which skips authorization and rule checks.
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

            internal CriteriaGetLevel()
            { 
            
            }

            internal CriteriaGetLevel(
                System.Guid engagementId, 
                System.Guid projectId)
            {
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
            }

            #endregion


            #region Doozer helpers

            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            /// <summary>
            /// RegisterProperty takes the property name from the lambda, linking each key to the
            /// property that reads and writes it.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(c => c.ProjectId);
            #endregion
        }




        protected void Child_Fetch(CriteriaGetLevel criteria)
        {

            RaiseListChangedEvents = false;
            // Add fails on a locked read-only list, so the lock is lifted for loading and restored
            // at the end.
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();


            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetProjectTaxLevI"))
            {
                
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    // @Type is set to "W", as in WorkCodeLevIIInfoList, but this procedure
                    // receives no group id.
                    db.AddInParameter(cmd, "@Type", DbType.String, "W");
        
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {

                    // One WorkCodeLevIInfo is added per row; an empty result leaves the list empty
                    // and locked.
                    while (reader.Read())
                        this.Add(WorkCodeLevIInfo.GetItem(reader));

                }

            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #endregion
    }
}
