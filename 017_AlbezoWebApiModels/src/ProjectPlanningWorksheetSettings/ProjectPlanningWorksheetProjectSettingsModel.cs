using System;

namespace Albezo.WebApi.Models.ProjectPlanningWorksheetSettings
{
    /// <summary>
    /// Project Planning Worksheet Project Settings</summary>
    public class ProjectPlanningWorksheetProjectSettingsModel : BaseModel
    {
        /// <summary>
        /// Unique GUID of the billing office used for TaskView.
        /// </summary>
        public Guid TaskViewBillingOfficeId { get; set; }

        /// <summary>
        /// Unique GUID of the billing office used in AssignmentView.
        /// </summary>
        public Guid AssignmentViewBillingOfficeId { get; set; }

        /// <summary>
        /// Unique GUID of the Project.
        /// </summary>
        public Guid ProjectId { get; set; }

        /// <summary>
        /// Unique identifier of the Resource.
        /// </summary>
        public Guid ResourceId { get; set; }
    }
}
