/*
 * Models one task's standard-time record of task identity, task date and billing office. GetItem
 * has the data portal run Child_Fetch on the reader's current row, which sets up identity fields,
 * loads the three columns through Fetch and then checks business rules once; Child_Create follows
 * the same steps without loading any data.
 */
#region Using
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq.Expressions;
using System.Reflection;
using System.Security.Permissions;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
#endregion // Using

namespace Albezo.BusinessServices.Timesheet
{
    [Serializable()]
    public class TaskStandardTimeEntity : CPBusinessBase<TaskStandardTimeEntity>
    {
        #region Business Methods/Properties
        /// <summary>
        /// Each PropertyInfo registers its property with CSLA's field manager, which GetProperty,
        /// SetProperty and LoadProperty use to hold the values.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.TaskId);
        /// <summary>
        /// Gets or sets the TaskId field.
        /// </summary>
        public IdentityField<Guid?> TaskId
        {
            [DebuggerStepThrough]
            get { return GetProperty(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> TaskDateProperty = RegisterProperty<SmartDate>(p => p.TaskDate);
        /// <summary>
        /// Gets or sets the TaskDate field.
        /// </summary>
        public SmartDate TaskDate
        {
            [DebuggerStepThrough]
            get { return GetProperty(TaskDateProperty); }
            set { SetProperty(TaskDateProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(p => p.BillingOfficeId);
        /// <summary>
        /// Gets or sets the BillingOfficeId field.
        /// </summary>
        public Guid? BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }
        #endregion

        #region Constructors
        public TaskStandardTimeEntity()
        {
            // Turns off the IEditableObject begin, cancel and end edit handling, so data binding
            // does not drive edit levels on this object.
            this.DisableIEditableObject = true;
        }

        internal static TaskStandardTimeEntity GetItem(CPSafeDataReader reader)
        {
            // Reads only the reader's current row; advancing the reader is left to the caller,
            // such as the list's fetch loop.
            return DataPortal.FetchChild<TaskStandardTimeEntity>(reader);
        }
        #endregion

        #region PreInitialization
        protected void InitializeLists() { }
        #endregion
        #region Child CRUD Methods

        protected void Child_Create(SingleCriteria<TaskStandardTimeEntity, TimesheetEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            // Rules are checked once after every field is set, since LoadProperty does not run
            // them per property.
            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty sets values without rule checks or dirty marking, so a freshly fetched
            // object is not seen as changed; TaskId is built from the TaskId and Name columns
            // together.
            LoadProperty(TaskIdProperty, reader.GetNullableIdentityField("TaskId", "Name"));
            LoadProperty(TaskDateProperty, reader.GetSmartDate("TaskDate"));
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
        }

        #endregion
    }
}
