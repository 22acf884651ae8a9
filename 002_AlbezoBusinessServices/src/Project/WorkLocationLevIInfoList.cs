using System; 
using System.Xml.XPath; 
using System.Web; 
using Csla; 
using Albezo.CommonServices.BO; 
using Albezo.CommonServices.BO.DataTypes; 
using Microsoft.Practices.EnterpriseLibrary.Data.Sql; 
using System.Data.Common; 
using System.Data; 
using Microsoft.Practices.EnterpriseLibrary.Data; 
using Albezo.CommonServices.BO.Data; 
using Csla.Data; 
using Albezo.CommonServices;
namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Work Location collection class to hold WorkLocation information in tax
    /// </summary>
    /// <impact>Low</impact>
    [Serializable]
    public class WorkLocationLevIInfoList : CPReadOnlyListBase<WorkLocationLevIInfoList, WorkLocationLevIInfo>
    {
        #region Constructors
        public WorkLocationLevIInfoList()
        {

        }
        #endregion
        #region Factory Methods
        /// <summary>
        /// This method creates a new instance of WorkLocationLevIInfoList object.
        /// </summary>
        /// <returns></returns>
        internal static WorkLocationLevIInfoList NewList()
        {
            // Returns an empty list without querying, for use when no engagement or project
            // applies.
            return new WorkLocationLevIInfoList();
        }
        #endregion
        #region Data Access Methods
        /// <summary>
        /// This method invokes the WorkLocationLevIInfo to create another WorkLocationLevIInfo object and adds it to WorkLocationLevIInfoList.
        /// </summary>
        /// <param name="criteria">Criteria object that holds EngagementId,ProjectId as parameters.</param>
        protected void Child_Fetch(CriteriaGetLevel criteria)
        {
            // Unlike the other lists here, the flags are switched before the database is opened,
            // so a failure while connecting or reading also leaves the list writable with
            // notifications off.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "GetProjectTaxLevI"))
            {
                // Both ids go to the procedure; an empty Guid for either is passed on as is and
                // not rejected here.
                database.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
                database.AddInParameter(dbCommand, "@ProjectId", System.Data.DbType.Guid, criteria.ProjectId);
                // The "l" type code selects which result set the procedure returns; this list and
                // its item columns assume that choice.
                database.AddInParameter(dbCommand, "@Type", System.Data.DbType.String, "l");
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // An empty result gives an empty list, which is still locked read-only below.
                    while (reader.Read())
                    {
                        Add(WorkLocationLevIInfo.GetItem(reader));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria
        /// <summary>
        /// This class holds parameters(EngagementId,ProjectId) to populate WorkLocationLevIInfoList.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetLevel : CPCriteriaBase<CriteriaGetLevel>
        {
            /// <summary>
            /// Criteria values are stored through registered properties so they serialize across
            /// the data portal.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            internal System.Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(c => c.ProjectId);
            internal System.Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
            /// <summary>
            ///  This is a default constructor.  
            /// </summary>
            internal CriteriaGetLevel()
            {

            }
            /// <summary>
            /// This constructor initializes EngagementId and ProjectId.
            /// </summary>
            /// <param name="engagementId">Engagement identifier.</param>
            /// <param name="projectId">Project identifier.</param>
            internal CriteriaGetLevel(System.Guid engagementId, System.Guid projectId)
            {
                // The properties are set through their internal setters, which use LoadProperty,
                // so no rules or notifications run.
                EngagementId = engagementId;
                ProjectId = projectId;
            }
        }
        #endregion  
    }
}
