/*
 * Extends the publisher repository with a lookup returning a project identifier and name pair for
 * a given project identifier.
 */
namespace Albezo.BusinessServices.Repositories.ProjectPlanning
{
    using System;

    using Albezo.CommonServices.Messaging;

    public interface IProjectPlanningSavingListenersRepository : IPublisherRepository
    {
        (Guid ProjectId, string Name) Get(Guid ProjectId);
    }
}
