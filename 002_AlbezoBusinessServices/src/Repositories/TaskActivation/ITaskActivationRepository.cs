/*
 * Tracks task activation background processes by process id and extends the publisher repository
 * contract; Insert records the job, resource, project, status and notification flag, and later
 * calls update status or the notification.
 */
using System;

using Albezo.BusinessServices.WebEntities.TaskActivation;
using Albezo.CommonServices.Messaging;
using Albezo.WebApi.Models.TaskActivation;

namespace Albezo.BusinessServices.Repositories.TaskActivation
{
    public interface ITaskActivationRepository : IPublisherRepository
    {
        /// <summary>
        /// Reads the entity back by process id, also taking a language and a company profile
        /// string.
        /// </summary>
        TaskActivationEntity Get(Guid backgroundProcessId, string language, string companyProfile);

        void Insert(Guid backgroundProcessId, int jobId, Guid resourceId, Guid projectId, TaskActivationStatus status, bool emailNotification);

        void Update(Guid backgroundProcessId, TaskActivationStatus status);

        /// <summary>
        /// Same as the overload above but also sets the job id.
        /// </summary>
        void Update(Guid backgroundProcessId, int jobId, TaskActivationStatus status);

        void UpdateEmailNotification(Guid backgroundProcessId);
    }
}
