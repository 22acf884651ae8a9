/*
 * Submits a short status update for one task: its forecast dates, a resource comment, and a value
 * of a given type. The Required attributes mark the fields that DataAnnotations validation checks.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.Task
{
    public class SimpleTaskStatusModel : BaseModel
    {
        [Required]
        public Guid TaskId { get; set; }        
        [Required]
        public DateTime ForecastFinish { get; set; }
        public DateTime? ForecastStart { get; set; }
        public string ResourceComment { get; set; }
        [Required]
        public TaskStatusValueType Type { get; set; }
        [Required]
        public decimal Value { get; set; }
    }
}
