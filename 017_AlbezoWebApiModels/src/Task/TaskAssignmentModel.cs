/*
 * Extends the worksheet base model with one task assignment's data: the resource, percent
 * completed, remaining effort, source assignment and source percentage, and a resource request.
 */
using Albezo.CommonServices;
using System;

namespace Albezo.WebApi.Models.Task
{
    public class TaskAssignmentModel : PPWBaseModel
    {
        public TaskAssignmentModel()
        {
            // Runs after the base constructor, so a new instance reports Task_Assignment until a
            // caller changes it.
            EntityType = AlbezoEntity.Task_Assignment;
        }
        /// <summary>
        /// Starts with an empty request object rather than null.
        /// </summary>
        public AssignmentResourceRequestModel ResourceRequest { get; set; } = new AssignmentResourceRequestModel();
        public decimal PercentCompleted { get; set; }
        public decimal RemainingEffort { get; set; }
        public IdentityModel<Guid> Resource { get; set; }
        public Guid TaskAssignmentId { get; set; }
        public Guid SourceTaskAssignmentId { get; set; }
        public decimal SourcePercentage { get; set; }
        public bool TaskRestriction { get; set; }
    }
}
