/*
 * Forms the shared base for tasks and assignments on the planning worksheet. It holds identity,
 * name, WBS, planned dates, effort, duration and predecessors, along with permission flags,
 * free-form attributes, configurable field mappings, field changes and errors. TaskModel and
 * TaskAssignmentModel derive from it, and TaskAssignmentModel's constructor sets EntityType after
 * this constructor has run.
 */
using Albezo.CommonServices;
using Albezo.WebApi.Models.ConfigurableFields;
using Albezo.WebApi.Models.Error;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.Task
{
    public class PPWBaseModel : BaseModel
    {
        /// <summary>
        /// Creates every collection, so derived models start with empty, non-null collections.
        /// </summary>
        public PPWBaseModel() {
            Errors = new List<ErrorModel>();
            Attributes = new Dictionary<string, object>();
            ConfigurableFieldsAttributes = new Dictionary<string, int>();
            EffortDistributions = new List<EffortDistributionModel>();
            FieldChanges = new List<FieldChangeModel>();
        }
        public bool Activate { get; set; }
        public bool AllowAssignSumTask { get; set; }        
        public Dictionary<string,object> Attributes { get; set; }
        /// <summary>
        /// The internal setter means only this assembly can replace the dictionary, although any
        /// caller can still add entries to it.
        /// </summary>
        public Dictionary<string, int> ConfigurableFieldsAttributes { get; internal set; } 
        public bool DeleteTask { get; set; }        
        public bool Draft { get; set; }        
        public short Duration { get; set; }       
        public bool ViewTask { get; set; }
        public bool EditTask { get; set; }        
        public IList<EffortDistributionModel> EffortDistributions { get; set; }        
        public AlbezoEntity EntityType { get; set; }
        /// <summary>
        /// With a private setter, the list made in the constructor stays the only one, and callers
        /// add errors to it.
        /// </summary>
        public IList<ErrorModel> Errors { get; private set; }
        /// <summary>
        /// Checked only when DataAnnotations validation runs on the model.
        /// </summary>
        [Required]
        public ICollection<FieldChangeModel> FieldChanges { get; set; }
        /// <summary>
        /// Id is an integer that is kept separate from the Guid TaskId.
        /// </summary>
        public int Id { get; set; }      
        public bool LockedForEdit { get; set; }        
        public string Name { get; set; }               
        public decimal PlannedEffort { get; set; }     
        public DateTime PlannedFinish { get; set; }        
        public DateTime PlannedStart { get; set; }       
        public string Predecessors { get; set; }        
        public Guid TaskId { get; set; }                 
        public bool Visible { get; set; }        
        public string WBS { get; set; }        
        public int WorkingDays { get; set; }
    }
}
