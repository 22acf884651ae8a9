/*
 * Tracks a task activation job: its job number, background process, resource, project, status,
 * description, and whether to send an email notification.
 */
using System;

namespace Albezo.WebApi.Models.TaskActivation
{
    public class TaskActivationModel : BaseModel
    {
        public int JobId { get; set; }
        public Guid BackgroundProcessId { get; set; }
        public Guid ResourceId { get; set; }
        public Guid ProjectId { get; set; }
        public TaskActivationStatus Status { get; set; }
        public string Description { get; set; }
        public bool EmailNotification { get; set; }
    }
}
