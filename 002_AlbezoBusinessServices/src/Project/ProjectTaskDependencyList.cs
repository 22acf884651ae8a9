/*
 * Loads the task dependency rows recorded for a project as a read-only list.
 * ProjectDependencyInfoList either runs the stored procedure GetInterProDependencyForProfile for a
 * project id or consumes a reader supplied by the caller. For each row it calls
 * ProjectDependencyInfo.GetProjectDependencyInfo, which copies the current row into get-only
 * properties by column name. Each item keeps the project, task and linked task as IdentityField
 * values built from two columns each, plus lag time, two flags, manager name, predecessor text and
 * planned start and finish dates. The column names read in Fetch must match what the procedure
 * returns.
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
using System.Collections.ObjectModel; 
using Albezo.CommonServices.BO.Data; 
using Csla.Data; 
using Albezo.CommonServices;
namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// This class holds the Project Inter Project Dependencies (PDEP)
    /// </summary>
    /// <impact>Medium</impact>
    [Serializable]
    public class ProjectDependencyInfo : CPReadOnlyBase<ProjectDependencyInfo>
    {
        #region Properties
        /// <summary>
        /// The project, task and linked task are each stored as an IdentityField of Guid, filled in
        /// Fetch from a pair of reader columns rather than from a single id column.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> ProjectIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ProjectId);
        public IdentityField<System.Guid> ProjectId
        {
            get
            {
                return GetProperty(ProjectIdProperty);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid>> TaskIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.TaskId);
        public IdentityField<System.Guid> TaskId
        {
            get
            {
                return GetProperty(TaskIdProperty);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid>> LinkedTaskIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.LinkedTaskId);
        public IdentityField<System.Guid> LinkedTaskId
        {
            get
            {
                return GetProperty(LinkedTaskIdProperty);
            }
        }

        /// <summary>
        /// Lag time is held as a plain int read straight from the LagTime column.
        /// </summary>
        public static readonly PropertyInfo<int> LagTimeProperty = RegisterProperty<int>(p => p.LagTime);
        public int LagTime
        {
            get
            {
                return GetProperty(LagTimeProperty);
            }
        }

        /// <summary>
        /// Both flags come directly from bit-style columns through GetBoolean.
        /// </summary>
        public static readonly PropertyInfo<bool> SendNotificationProperty = RegisterProperty<bool>(p => p.SendNotification);
        public bool SendNotification
        {
            get
            {
                return GetProperty(SendNotificationProperty);
            }
        }

                public static readonly PropertyInfo<bool> MoveAffectedTaskDateProperty = RegisterProperty<bool>(p => p.MoveAffectedTaskDate);
        public bool MoveAffectedTaskDate
        {
            get
            {
                return GetProperty(MoveAffectedTaskDateProperty);
            }
        }

        /// <summary>
        /// Manager name and predecessor are free text copied as read, with no lookup.
        /// </summary>
        public static readonly PropertyInfo<String> ManagerNameProperty = RegisterProperty<String>(p => p.ManagerName);
        public String ManagerName
        {
            get
            {
                return GetProperty(ManagerNameProperty);
            }
        }

        public static readonly PropertyInfo<String> PredecessorProperty = RegisterProperty<String>(p => p.Predecessor);
        public String Predecessor
        {
            get
            {
                return GetProperty(PredecessorProperty);
            }
        }

        /// <summary>
        /// Planned start and finish are SmartDate values read through GetSmartDate.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(p => p.PlannedStart);
        public SmartDate PlannedStart
        {
            get
            {
                return GetProperty(PlannedStartProperty);
            }
        }

        public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);
        public SmartDate PlannedFinish
        {
            get
            {
                return GetProperty(PlannedFinishProperty);
            }
        }
        #endregion
        #region Constructors
        /// <summary>
        /// The data portal needs a parameterless constructor to create the object before calling
        /// Child_Fetch.
        /// </summary>
        public ProjectDependencyInfo()
        {

        }
        #endregion
        #region Factory Methods
        /// <summary>
        ///  This is a internal method, to retrive an item from Safedatareader.
        /// </summary>
        /// <param name="reader">SafeDataReader[CPSafedatareader] object from datasource.</param>
        /// <returns>ProjectDependencyInfo object.</returns>
        internal static ProjectDependencyInfo GetProjectDependencyInfo(CPSafeDataReader reader)
        {
            // Copies the reader's current row only; it does not call Read, so the caller controls
            // which row is loaded.
            return Csla.DataPortal.FetchChild<ProjectDependencyInfo>(reader);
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
            #region Project ID
            // GetIdentityField is given the id column and a second column, here ProjectId with
            // pname, TaskId with TName and LinkedTaskid with LinkedTask; all six must be present
            // in the result set.
            LoadProperty(ProjectIdProperty,
            reader.GetIdentityField("ProjectId", "pname")); 
            #endregion
            #region Task Id            
            LoadProperty(TaskIdProperty,
            reader.GetIdentityField("TaskId", "TName")); 
            #endregion
            #region Linked Task Id            
            LoadProperty(LinkedTaskIdProperty,
            reader.GetIdentityField("LinkedTaskid", "LinkedTask")); 
            #endregion
            #region Lag Time            
            // The procedure must return LagTime as an integer column for GetInt32 to read it.
            LoadProperty(LagTimeProperty,
            reader.GetInt32("LagTime")); 
            #endregion
            #region Send Notification            
            // Each flag column is read as a boolean.
            LoadProperty(SendNotificationProperty,
            reader.GetBoolean("SendNotification")); 
            #endregion
            #region Move AffectedTask Date            
            LoadProperty(MoveAffectedTaskDateProperty,
            reader.GetBoolean("MoveAffectedTaskDate")); 
            #endregion
            #region Manager Name            
            // Both columns are read as strings.
            LoadProperty(ManagerNameProperty,
            reader.GetString("ManagerName")); 
            #endregion
            #region Predecessor            
            LoadProperty(PredecessorProperty,
            reader.GetString("Predecessor")); 
            #endregion
            #region PlannedStart            
            // Both dates are read as SmartDate values.
            LoadProperty(PlannedStartProperty,
            reader.GetSmartDate("PlannedStart")); 
            #endregion
            #region PlannedFinish            
            LoadProperty(PlannedFinishProperty,
            reader.GetSmartDate("PlannedFinish")); 
            #endregion
        }

        #endregion
    }
    #region Implements
    /// <summary>
    /// Collection class to hold all the Project Inter Project Dependencies (PDEP)
    /// </summary>
    /// <impact>Medium</impact>
    [Serializable]
    public class ProjectDependencyInfoList : CPReadOnlyListBase<ProjectDependencyInfoList, ProjectDependencyInfo>
    {
        #region Constructors
        /// <summary>
        /// Public parameterless constructor used when the data portal or NewList creates the list.
        /// </summary>
        public ProjectDependencyInfoList()
        {

        }
        #endregion
        #region Factory Methods
        /// <summary>
        /// This method is used to create instance of collection object.
        /// </summary>
        /// <returns>ProjectDependencyInfoList object.</returns>
        internal static ProjectDependencyInfoList NewList()
        {
            // Returns an empty list without touching the database.
            return new ProjectDependencyInfoList();
        }

        /// <summary>
        /// This method is used to create instance of collection object.
        /// </summary>
        /// <param name="projectId">Project identifier.</param>
        /// <returns>ProjectDependencyInfoList object.</returns>
        internal static ProjectDependencyInfoList GetItems(System.Guid projectId)
        {
            // Wrapping the project id in SingleCriteria makes the data portal call the criteria
            // overload of Child_Fetch, which runs the stored procedure.
            return Csla.DataPortal.FetchChild<ProjectDependencyInfoList>(new SingleCriteria<ProjectDependencyInfoList, System.Guid>(projectId));
        }
        /// <summary>
        /// This method is used to create instance of collection object.
        /// </summary>
        /// <param name="reader"> Instance of  SafeDataReader[CPSafeDataReader].</param>
        /// <returns>ProjectDependencyInfoList object.</returns>
        internal static ProjectDependencyInfoList GetItem(CPSafeDataReader reader)
        {
            // Passing a reader selects the reader overload, which consumes every remaining row;
            // the caller keeps ownership of the reader and must dispose it.
            return Csla.DataPortal.FetchChild<ProjectDependencyInfoList>(reader);
        }
        #endregion
        #region Data Access Methods
        /// <summary>
        /// This method invokes the GetProjectDependencyInfo() methods to create ProjectDependencyInfo object.
        /// </summary>
        /// <param name="reader">Instance of  SafeDataReader[CPSafedataReader].</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Notifications are off and IsReadOnly lowered only while rows are added, so Add is
            // allowed and no per-item list events fire; both are restored after the last row.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                // One item per row read; a reader with no rows leaves the list empty.
                Add(ProjectDependencyInfo.GetProjectDependencyInfo(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        /// <summary>
        /// Fetch method to read and fill ProjectDependencyInfoList class
        /// </summary>
        /// <param name="criteria">Singlecriteria object ,which holds projectId as parameter</param>
        protected void Child_Fetch(SingleCriteria<ProjectDependencyInfoList, System.Guid> criteria)
        {
            // Unlike the reader overload, this one opens its own database connection and command.
            SqlDatabase database = CPUtilities.CreateDatabase();
            // The procedure name is fixed; its result columns must supply every name read in
            // ProjectDependencyInfo.Fetch.
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "GetInterProDependencyForProfile"))
            {
                // The project id from the criteria is the procedure's only parameter.
                database.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, criteria.Value);
                // The using blocks dispose the reader and then the command when loading ends,
                // including when an exception is thrown.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Same loading steps as the reader overload above.
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (reader.Read())
                    {
                        Add(ProjectDependencyInfo.GetProjectDependencyInfo(reader));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion
    }
    #endregion
}
