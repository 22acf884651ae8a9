/*
 * Checks the execution context and then hands the client's changed scheduler items to the temp
 * database repository to be kept.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.ServiceScheduler;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ServiceScheduler;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerTempDbUpdater
{
    /// <inheritdoc />
    public class ServiceSchedulerTempDbUpdateProvider : IServiceSchedulerTempDbUpdateProvider
    {
        private IServiceSchedulerTempDbRepository _serviceSchedulerTempDbRepository;

        #region Constructors

        public ServiceSchedulerTempDbUpdateProvider(IServiceSchedulerTempDbRepository serviceSchedulerTempDbRepository)
        {
            serviceSchedulerTempDbRepository.ArgumentIsNotNull();
            // The repository is checked for null first, so this field is not null after
            // construction.
            _serviceSchedulerTempDbRepository = serviceSchedulerTempDbRepository;
        }

        #endregion


        #region IServiceSchedulerTempDbUpdateProvider Implementation

        /// <inheritdoc />
        public void PreserveClientChanges(IExecutionContext executionContext, IEnumerable<ServiceSchedulerItemModel> entities)
        {
            executionContext.ArgumentIsNotNull();

            // An empty ResourceId or SessionId throws ArgumentOutOfRangeException with that name
            // before any repository work.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }

            if (executionContext.SessionId == default(Guid))
            {
                throw new ArgumentOutOfRangeException("SessionId");
            }

            // Only ResourceId and the items are passed on; SessionId is checked above but not
            // passed to the repository.
            _serviceSchedulerTempDbRepository.PreserveClientChanges(executionContext.ResourceId, entities);
        }

        #endregion
    }
}
