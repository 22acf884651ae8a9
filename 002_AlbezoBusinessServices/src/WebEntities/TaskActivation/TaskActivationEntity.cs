/*
 * Groups the fields of one task activation: background process, project and resource ids, a job
 * number, description, an email notification flag and a status.
 */
using System;
using Albezo.WebApi.Models.TaskActivation;

namespace Albezo.BusinessServices.WebEntities.TaskActivation
{
    public class TaskActivationEntity
    {
        public Guid BackgroundProcessId { get; set; }

        public string Description { get; set; }

        public bool EmailNotification { get; set; }

        public int JobId { get; set; }

        public Guid ProjectId { get; set; }

        public Guid ResourceId { get; set; }

        public TaskActivationStatus Status { get; set; }
    }
}
