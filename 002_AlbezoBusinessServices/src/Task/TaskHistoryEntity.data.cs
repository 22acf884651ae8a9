using System;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// This business object represents task history record that is used to update history.
    /// </summary>
    public partial class TaskHistoryEntity
    {

        #region Properties

        /// <summary>
        /// The managed field for the TaskHistoryId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> TaskHistoryIdProperty = RegisterProperty<Guid>(p => p.TaskHistoryId);

        /// <summary>
        /// The managed field for the CustomerId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

        /// <summary>
        /// The managed field for the EngagementId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);

        /// <summary>
        /// The managed field for the ProjectId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);

        /// <summary>
        /// The managed field for the TaskId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(p => p.TaskId);

        /// <summary>
        /// The managed field for the Billable property.
        /// </summary>
        public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(p => p.Billable);

        /// <summary>
        /// The managed field for the AppliedDate property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> AppliedDateProperty = RegisterProperty<SmartDate>(p => p.AppliedDate);

        /// <summary>
        /// The managed field for the ChangeDate property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ChangeDateProperty = RegisterProperty<SmartDate>(p => p.ChangeDate);        

        /// <summary>
        /// The managed field for the ChangedBy property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ChangedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.ChangedBy);

        #endregion
    }
}
