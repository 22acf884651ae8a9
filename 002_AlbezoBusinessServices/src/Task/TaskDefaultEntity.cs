/*
 * Serializable holder of default values for a task: customer, engagement, project and staffing
 * workgroup as IdentityField<Guid>, optional work code and location selections, and project flags
 * and numbers. It contains no logic, and callers fill and read it directly.
 */
using System;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Task
{
    [Serializable]
    public class TaskDefaultEntity
    {
        public IdentityField<Guid> Customer { get; set; }

        public IdentityField<Guid> Engagement { get; set; }

        public IdentityField<Guid> Project { get; set; }

        public bool Billable { get; set; }
        public bool AllowProjectOverride { get; set; }
        public string ProjectStatus { get; set; }

        /// <summary>
        /// WorkCode through WorkLocationGroup wrap Guid?, so these defaults can be absent, unlike
        /// Customer, Engagement, Project and StaffingWorkgroup.
        /// </summary>
        public IdentityField<Guid?> WorkCode { get; set; }

        public IdentityField<Guid?> WorkCodeCategory { get; set; }

        public IdentityField<Guid?> WorkLocation { get; set; }

        public IdentityField<Guid?> WorkLocationGroup { get; set; }

        public IdentityField<Guid> StaffingWorkgroup { get; set; }

        public decimal ConversionToDay { get; set; }

        public int MSPProjectId { get; set; }

        public bool ForceFixedFeeSelection { get; set; }
    }
}
