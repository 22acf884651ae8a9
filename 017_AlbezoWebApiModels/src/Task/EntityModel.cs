/*
 * Identifies a task or assignment entity by its task ID, its assignment ID and its entity type.
 * The constructor creates its effort distribution list, so the list starts empty.
 */
using Albezo.CommonServices;
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Task
{
    public class EntityModel : BaseModel
    {
        public EntityModel()
        {
            EffortDistributions = new List<EffortDistributionModel>();
        }
        public Guid TaskAssignmentId { get; set; }
        public Guid TaskId { get; set; }
        public IList<EffortDistributionModel> EffortDistributions { get; set; }
        public AlbezoEntity EntityType { get; set; }
    }
}
