/*
 * Reads and updates a resource's demand defaults through the repository, and validates each update
 * with the injected validator before saving it.
 */
using System;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using FluentValidation;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using System.Linq;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandDefaults
{
	public class DemandDefaultsEntity: ValidatorBase<DemandDefaultsModel>, IDemandDefaultsEntity
    {
        
        #region Constructors

        private readonly IDemandDefaultsRepository _demandDefaultsRepository;

        public DemandDefaultsEntity(IDemandDefaultsRepository demandDefaultsRepository, IValidator<DemandDefaultsModel> validator) : base(validator)
        {
            demandDefaultsRepository.ArgumentIsNotNull(nameof(demandDefaultsRepository));
            validator.ArgumentIsNotNull(nameof(validator));

            _demandDefaultsRepository = demandDefaultsRepository;
        }

	    #endregion
	    
        public DemandDefaultsModel Get(Guid resourceId)
        {
            // An empty Guid returns a new blank model without touching the repository.
            if (resourceId == default(Guid))
            {
                return new DemandDefaultsModel();
            }

            return _demandDefaultsRepository.Get(resourceId);
        }

        public DemandDefaultsModel Update(DemandDefaultsModel entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));

            // Runs only the ApiPost rule set, and its outcome is read from BrokenRules on the next
            // line.
            ValidateEntity(entity, EnumValidationRuleSets.ApiPost);
            if (!BrokenRules.Any())
            {
                // Saves only when validation found no broken rules, and returns what the
                // repository gives back.
                return _demandDefaultsRepository.Update(entity);
            }

            // On failure the input is returned unsaved, so callers must check BrokenRules to tell
            // the two outcomes apart.
            return entity;
        }
    }
}
