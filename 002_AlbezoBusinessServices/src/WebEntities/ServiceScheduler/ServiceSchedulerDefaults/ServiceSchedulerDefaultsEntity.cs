/*
 * Reads the service scheduler defaults for one resource through a repository, with a validator
 * passed to the base class.
 */
using System;
using Albezo.BusinessServices.Repositories.ServiceScheduler;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ServiceScheduler;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerDefaults
{
    /// <summary>
    /// Default entity.
    /// </summary>
    public class ServiceSchedulerDefaultsEntity : ValidatorBase<ServiceSchedulerDefaultsModel>, IServiceSchedulerDefaultsEntity
    {
        private readonly IServiceSchedulerDefaultsRepository _serviceSchedulerDefaultsRepository;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="serviceSchedulerDefaultsRepository">Repository.</param>
        /// <param name="validator">Validator.</param>
        public ServiceSchedulerDefaultsEntity(IServiceSchedulerDefaultsRepository serviceSchedulerDefaultsRepository,
            IValidator<ServiceSchedulerDefaultsModel> validator)
            : base(validator)
        {
            this._serviceSchedulerDefaultsRepository = serviceSchedulerDefaultsRepository
                                               ?? throw new ArgumentNullException(nameof(serviceSchedulerDefaultsRepository));
            // The base constructor has already received the validator, so this check runs after
            // the base constructor has accepted it.
            validator.ArgumentIsNotNull();
        }

        /// <inheritdoc />
        public ServiceSchedulerDefaultsModel Get(Guid resourceId)
        {
            // An empty Guid returns null without calling the repository.
            if (resourceId == default(Guid))
            {
                return null;
            }
            // The repository result is returned as is, including null when the repository gives
            // null.
            return this._serviceSchedulerDefaultsRepository.Get(resourceId);
        }
    }
}
