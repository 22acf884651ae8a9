/*
 * Represents one row of work location group data used for a project's tax settings, read-only once
 * loaded. WorkLocationLevIInfoList creates one item per row returned by the GetProjectTaxLevI
 * procedure. It passes each row to GetItem, and the CSLA data portal then calls Child_Fetch and
 * Fetch to copy four columns into get-only properties by name.
 */
using System; 
using System.Xml.XPath; 
using System.Text; 
using System.Linq;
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
    #region Implements
    /// <summary>
    /// Work LocationGroup class to hold WorkLocation information in tax
    /// </summary>
    /// <impact>Low</impact>
    [Serializable]
    public class WorkLocationLevIInfo : CPReadOnlyBase<WorkLocationLevIInfo>
    {
        #region Properties
        /// <summary>
        /// Each property pairs a static PropertyInfo registered with CSLA with a getter, and each
        /// is set only by LoadProperty in Fetch.
        /// </summary>
        public static readonly PropertyInfo<System.String> WorkLocGroupsProperty = RegisterProperty<System.String>(p => p.WorkLocGroups);
        public System.String WorkLocGroups
        {
            get
            {
                return GetProperty(WorkLocGroupsProperty);
            }
        }

        public static readonly PropertyInfo<System.Guid> WorkLocationGroupIdProperty = RegisterProperty<System.Guid>(p => p.WorkLocationGroupId);
        public System.Guid WorkLocationGroupId
        {
            get
            {
                return GetProperty(WorkLocationGroupIdProperty);
            }
        }

        public static readonly PropertyInfo<System.String> WorklocGrDescrProperty = RegisterProperty<System.String>(p => p.WorklocGrDescr);
        public System.String WorklocGrDescr
        {
            get
            {
                return GetProperty(WorklocGrDescrProperty);
            }
        }

        public static readonly PropertyInfo<System.Boolean> EngHasProperty = RegisterProperty<System.Boolean>(p => p.EngHas);
        public System.Boolean EngHas
        {
            get
            {
                return GetProperty(EngHasProperty);
            }
        }

        #endregion
        #region Factory Methods
        /// <summary>
        /// This is a internal method, to retrive an item from Safedatareader.
        /// </summary>
        /// <param name="reader">Instance of SafeDataReader[CPSafedatareader] object from datasource.</param>
        /// <returns>WorkLocationLevIInfo object.</returns>
        internal static WorkLocationLevIInfo GetItem(CPSafeDataReader reader)
        {
            // Copies the reader's current row without advancing it; the list's loop calls Read
            // before each call.
            return Csla.DataPortal.FetchChild<WorkLocationLevIInfo>(reader);
        }
        #endregion
        #region Data Access
        /// <summary>
        /// This method initializes the instance values. 
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
        }
         /// <summary>
        /// This method invokes the Fetch().
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // All loading is done in Fetch, so Child_Fetch is the only entry the data portal
            // needs.
            Fetch(reader);
        }

        private void Fetch(CPSafeDataReader reader)
        {
            #region WorkLocGroups            
            // These column names must match those returned by GetProjectTaxLevI when it is called
            // with type "l".
            LoadProperty(WorkLocGroupsProperty,
            reader.GetString("WorkLocGroups")); 
            #endregion
            #region WorkLocationGroupId            
            LoadProperty(WorkLocationGroupIdProperty,
            reader.GetGuid("WorkLocationGroupId")); 
            #endregion
            #region WorklocGrDescr            
            LoadProperty(WorklocGrDescrProperty,
            reader.GetString("WorklocGrDescr")); 
            #endregion
            #region EngHas            
            // EngHas is read as an integer and then converted, so 0 gives false and any other
            // value gives true; both 1 and -1 give true. The column must be readable as Int32 for
            // the read to succeed.
            LoadProperty(EngHasProperty,
            Convert.ToBoolean(reader.GetInt32("EngHas"))); 
            #endregion

        }
        #endregion
    }
    #endregion
}
