/*
 * Loads a read-only list of second-level work location entries for one engagement, project and
 * work location group. It calls the same GetProjectTaxLevII stored procedure as
 * WorkCodeLevIIInfoList, but passes "l" as @Type where that list passes "W". CriteriaGetLevel
 * carries the three ids through the CSLA data portal to Child_Fetch. Child_Fetch unlocks the list,
 * adds one WorkLocationLevIIInfo per row and locks the list again. The class's own NewList factory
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
    /// WorkLocationLevIIInfoList (read-only list),农<see cref="T:WorkLocationLevIIInfoList"/>
    /// </summary>

    [Serializable()]
    public class WorkLocationLevIIInfoList : CPReadOnlyListBase<WorkLocationLevIIInfoList, WorkLocationLevIIInfo>
    {
        #region Standard Factory Methods and Constructors

        internal static WorkLocationLevIIInfoList NewList()
        {
            return new WorkLocationLevIIInfoList();
        }

        #endregion

        #region Factory Methods

      

        #region Child Populate List Methods (Criteria)

        /// <summary>
        /// Serializable so the criteria can travel through the data portal; each id lives in a
        /// registered managed property.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetLevel : CPCriteriaBase<CriteriaGetLevel>
        {
            #region Private Business Methods and Properties

            internal System.Guid EngagementId
            {
                get
                {
                    // ReadProperty and LoadProperty go straight to the managed field, bypassing
                    // authorization and business rules.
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

            internal System.Guid WorkLocationGroupId
            {
                get
                {
                    return ReadProperty(WorkLocationGroupIdProperty);
                }

                set
                {
                    LoadProperty(WorkLocationGroupIdProperty, value);
                }
            }

            internal CriteriaGetLevel()
            { 
            
            }

            /// <summary>
            /// No id is checked here, so a Guid.Empty argument is passed to the stored procedure
            /// unchanged.
            /// </summary>
            internal CriteriaGetLevel(
                System.Guid engagementId, 
                System.Guid projectId,
                System.Guid workLocationGroupId)
            {
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
                this.WorkLocationGroupId = workLocationGroupId;                
            }

            #endregion


            #region Doozer helpers

            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(c => c.ProjectId);
            /// <summary>
            /// Each key is registered under the property name taken from its lambda and is the key
            /// the getters and setters above use.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> WorkLocationGroupIdProperty = RegisterProperty<System.Guid>(c => c.WorkLocationGroupId);
            

            #endregion
        }

        protected void Child_Fetch(CriteriaGetLevel criteria)
        {

            RaiseListChangedEvents = false;
            // The list must be writable for Add to succeed; it is locked again after the reader is
            // disposed.
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();


            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetProjectTaxLevII"))
            {
                
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupId);
                    // The @Type value "l" is lowercase, unlike the "W" that the work code lists
                    // send.
                    db.AddInParameter(cmd, "@Type", DbType.String, "l");
                
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {

                    // Each row becomes one WorkLocationLevIIInfo; with no rows the list stays
                    // empty but is still locked.
                    while (reader.Read())
                        this.Add(WorkLocationLevIIInfo.GetItem(reader));

                }

            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #endregion
    }
}
