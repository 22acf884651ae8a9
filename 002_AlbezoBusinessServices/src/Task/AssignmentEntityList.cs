using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Core;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Task
{
    #region AssignmentEntityList

    /// <summary>
    /// AssignmentEntityList (editable child list).<br />
    /// </summary>
    [Serializable]
    public class AssignmentEntityList : CPBusinessListBase<AssignmentEntityList, AssignmentEntity>
    {
        #region Fields

        /// <summary>
        /// Cached default for new assignments; null until the first NewItem call reads the column
        /// default from the database, then reused for the life of this list.
        /// </summary>
        private LoadingMethod? _defaultLoadingMethod;

        #endregion

        #region Accessors

        #endregion

        #region Contructor

        /// <summary>
        /// Initializes a new instance of the <see cref="AssignmentEntityList"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
        public AssignmentEntityList()
        {
            // Use factory methods and do not use direct creation.
            MarkAsChild();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Finds a single assignment based on its unqiue Id
        /// </summary>
        /// <param name="assignmentId">unique Id of assignment</param>
        /// <returns>matching assignment or null</returns>
        public AssignmentEntity FindAssignment(Guid assignmentId)
        {
            return this.FirstOrDefault(a => a.TaskAssignmentId.Equals(assignmentId));
        }

        /// <summary>
        /// Finds the assignments.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <returns></returns>
        public List<AssignmentEntity> FindAssignments(Guid resourceId)
        {
            return this.Where(a => a.Resource.Id.Equals(resourceId)).ToList();
        }

        /// <summary>
        /// Gets the assignment list.
        /// </summary>
        /// <param name="task">The task.</param>
        /// <returns></returns>
        public static AssignmentEntityList GetAssignmentList(TaskEntity task)
        {
            return DataPortal.FetchChild<AssignmentEntityList>(new SingleCriteria<AssignmentEntityList, TaskEntity>(task));
        }

        /// <summary>
        /// News the item.
        /// </summary>
        /// <returns></returns>
        public AssignmentEntity NewItem()
        {
            // Must run before the item is created so the cached value below is set; it returns at
            // once after the first successful lookup.
            this.PopulateDefaultLoadingMethod();

            // The list's parent is cast to TaskEntity, so this only works once the list is
            // attached to a task.
            var item = DataPortal.CreateChild<AssignmentEntity>(new SingleCriteria<AssignmentEntity, TaskEntity>((TaskEntity)this.Parent));

            // If the default lookup returned no row, the field stays null and .Value throws
            // InvalidOperationException here.
            item.LoadingMethod = this._defaultLoadingMethod.Value;
            Add(item);
            return item;
        }

        /// <summary>
        /// Child_s the fetch.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void Child_Fetch(SingleCriteria<AssignmentEntityList, TaskEntity> criteria)
        {
            // Convert taskIds list to Xml format Expected by procedure

            var taskIdsNode = new XElement("root");
            // The procedure takes an XML list of task ids; here it is a single-element list, e.g.
            // <root><task taskid="..."/></root>.
            var taskNode = new XElement("task", new XAttribute("taskid", criteria.Value.TaskId.ToString()));
            taskIdsNode.Add(taskNode);

            // Clear collection before fetching.
            this.Clear();

            // get the datatype and connection string for the backend database
            var database = CPUtilities.CreateDatabase();

            using (var command = CPUtilities.GetStoredProcCommand(database, "dbo.CSLA_Task_GetTasks"))
            {
                // Filters by the logged-in user, so the global context must hold that user's id as
                // a Guid string or this constructor throws.
                database.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(command, "@TaskIds", System.Data.DbType.Xml, taskIdsNode.ToString());
                // Asks only for assignment rows, not the task rows themselves.
                database.AddInParameter(command, "@GetTasks", System.Data.DbType.Boolean, false);
                database.AddInParameter(command, "@IncludeAssignments", System.Data.DbType.Boolean, true);

                using (var safeDataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // Suppresses one change notification per added row during the bulk load; it is
                    // switched back on only if every row loads without throwing.
                    this.RaiseListChangedEvents = false;

                    while (safeDataReader.Read())
                    {
                        this.AddAssignmentEntity(safeDataReader, criteria.Value.SuppressRuleCheck);
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Adds the assignment entity.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <param name="suppressRuleCheck">if set to <c>true</c> [suppress rule check].</param>
        internal void AddAssignmentEntity(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            var assignmentEntity = AssignmentEntity.GetAssignment(reader);
            // Only assigned when it differs, so an unchanged value does not trigger a property
            // write.
            if (assignmentEntity.SuppressRuleCheck != suppressRuleCheck)
            {
                assignmentEntity.SuppressRuleCheck = suppressRuleCheck;
            }
            this.Add(assignmentEntity);
        }

        /// <summary>
        /// Gets the assignment.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <param name="task">The task.</param>
        /// <returns></returns>
        internal static AssignmentEntityList GetAssignment(CPSafeDataReader reader, TaskEntity task)
        {
            return DataPortal.FetchChild<AssignmentEntityList>(reader, task);
        }

        /// <summary>
        /// Gets the billing role updated assignments.
        /// </summary>
        /// <returns></returns>
        internal List<AssignmentEntity> GetBillingRoleUpdatedAssignments()
        {
            // Compares the stored original billing role id with the current one; an assignment
            // whose "BillingRole" original was never recorded throws here.
            return this.Where(a => !((IdentityField<Guid?>)a.OriginalValues["BillingRole"].Value).Id.Equals(a.BillingRole.Id)).ToList();
        }

        /// <summary>
        /// Gets the deleted assignments.
        /// </summary>
        /// <returns></returns>
        internal MobileList<AssignmentEntity> GetDeletedAssignments()
        {
            return this.DeletedList;
        }

        /// <summary>
        /// Gets the list.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns></returns>
        internal static AssignmentEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<AssignmentEntityList>(reader);
        }

        /// <summary>
        /// Gets the loading method.
        /// </summary>
        /// <param name="loadingMethod">The loading method.</param>
        /// <returns></returns>
        internal static LoadingMethod GetLoadingMethod(string loadingMethod)
        {
            var loadMethod = 1;
            // Keeps only the digits, so a column default such as "((2))" becomes 2; with no digits
            // or an unparsable number it falls back to 1.
            loadMethod = int.TryParse(Regex.Replace(loadingMethod, @"[^0-9]", ""), out loadMethod) ? loadMethod : 1;
            // A number with no matching enum member gives Percent rather than an undefined cast.
            if (Enum.IsDefined(typeof(LoadingMethod), loadMethod))
            {
                return (LoadingMethod)loadMethod;
            }
            return LoadingMethod.Percent;
        }

        /// <summary>
        /// New Child Instance of type AssignmentEntityList
        /// </summary>
        /// <returns></returns>
        internal static AssignmentEntityList NewAssignmentEntityList()
        {
            return new AssignmentEntityList();
        }

        /// <summary>
        /// Populates the default loading method.
        /// </summary>
        private void PopulateDefaultLoadingMethod()
        {
            // Queried at most once per list instance.
            if (this._defaultLoadingMethod.HasValue)
            {
                return;
            }

            var database = CPUtilities.CreateDatabase();
            // Reads the SQL column default for TaskAssignment.loadingmethod; with no default
            // constraint ISNULL yields '1'. NOLOCK avoids blocking on catalog locks.
            string query = @"SELECT  ISNULL(Object_definition(col.default_object_id), '1') AS LoadingMethod
FROM    sys.columns col WITH (NOLOCK)
WHERE   col.Name = 'loadingmethod' AND col.object_id = Object_id('TaskAssignment')";

            using (var command = CPUtilities.GetSqlStringCommand(database, query.ToString()))
            {
                using (var safeDataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (safeDataReader.Read())
                    {
                        // At most one row matches; with none, the field stays unset.
                        this._defaultLoadingMethod = GetLoadingMethod(safeDataReader.GetString("LoadingMethod"));
                    }
                }
            }
        }
        #endregion
    }

    #endregion
}
