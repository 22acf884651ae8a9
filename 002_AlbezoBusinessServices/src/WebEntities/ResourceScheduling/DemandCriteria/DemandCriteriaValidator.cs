/*
 * Validates a demand criteria model with FluentValidation, using three named rule sets: Save,
 * Delete and "ExceedsDemandItemsLimit". The caller's identity is a Guid parsed from the current
 * thread principal's name. That Guid drives two lazily computed values, the caller's feature codes
 * and whether the caller is a resource manager, and each is looked up at most once per validator
 * instance. The Save rules run only after an access check passes. They then check mandatory fields
 * and date and day bounds, and pass each criteria item to its own child validator. Error codes
 * double as keys into IApiErrorCodes for message text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Repositories.Functions;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public class DemandCriteriaValidator : AbstractValidator<DemandCriteriaModel>
    {
        /// <summary>
        /// Each code is used both as the message lookup key and, through ToString, as the reported
        /// error code, so -2501 is reported as "-2501".
        /// </summary>
        private const int AccessCheck = -2501;
        private const int MandatoryCheck = -2200;
        private const int BoundsCheck = -2201;
        private const int MandatoryDemand = -2600;
        private const int ExceedsDemandItemsLimit = -2601;

        /// <summary>
        /// With no date range, DaysToDisplay must lie in 0..999 inclusive; with both dates set it
        /// must be exactly 0.
        /// </summary>
        private const int MinDaysNumber = 0;
        private const int MaxDaysNumber = 999;

        private readonly IApiErrorCodes _apiErrorCodes;
        /// <summary>
        /// Read once through Get() in the constructor, so DemandItemLimit stays fixed for this
        /// instance's lifetime.
        /// </summary>
        private readonly DemandCriteriaRuntimeSettingsModel _demandCriteriaRuntimeSettings;
        /// <summary>
        /// Built on first access and then cached by Lazy for the rest of this instance's life.
        /// </summary>
        private readonly Lazy<HashSet<string>> _features;
        private readonly IFunctionsRepository _functionsRepository;
        private readonly IResourceManagersRepository _resourceManagersRepository;
        private readonly Lazy<bool> _resourceManager;


        public DemandCriteriaValidator(IApiErrorCodes apiErrorCodes, IResourceInformationRepository resourceInformationRepository, IFunctionsRepository functionsRepository, IResourceManagersRepository resourceManagersRepository, IDemandCriteriaRuntimeSettingsProvider demandCriteriaRuntimeSettings)
        {
            apiErrorCodes.ArgumentIsNotNull();
            resourceInformationRepository.ArgumentIsNotNull();
            functionsRepository.ArgumentIsNotNull();
            resourceManagersRepository.ArgumentIsNotNull();
            demandCriteriaRuntimeSettings.ArgumentIsNotNull();

            _functionsRepository = functionsRepository;
            _resourceManagersRepository = resourceManagersRepository;
            _apiErrorCodes = apiErrorCodes;
            _demandCriteriaRuntimeSettings = demandCriteriaRuntimeSettings.Get();

            // An identity that is not a Guid yields an empty set; a null record or null Features
            // list also falls back to an empty set.
            _features = new Lazy<HashSet<string>>(() =>
            {
                if (ResourceSelector() == Guid.Empty)
                    return new HashSet<string>();

                return new HashSet<string>(resourceInformationRepository?.Get(ResourceSelector())?.Features ?? new List<string>());
            });

            // The short-circuit skips the repository call when the identity did not parse, so such
            // callers are never treated as resource managers.
            _resourceManager = new Lazy<bool>(() => ResourceSelector() != Guid.Empty && resourceInformationRepository.IsResourceManager(ResourceSelector()));


            this.AddCommonRules();
            this.AddDeleteRules();

            this.AddCustomRuleSets();
        }

        #region Common


        private void AddCommonRules()
        {
            this.RuleSet(EnumValidationRuleSets.Save.ToString(), () =>
            {
                // The caller must hold the "MRV" feature or be a resource manager. Because the
                // remaining Save rules sit in DependentRules, none of them run if this check
                // fails. The message is formatted with the rule set name "Save".
                this.RuleFor(x => x)
                .Must(x => _features.Value.Contains("MRV") || _resourceManager.Value).WithMessage(x => string.Format(_apiErrorCodes.GetMessage(AccessCheck), EnumValidationRuleSets.Save.ToString()))
                .WithErrorCode(AccessCheck.ToString())
                .DependentRules(() =>
                {
                    this.RuleFor(x => x.Name)
                    .NotEmpty().WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "Name"))
                    .WithErrorCode(MandatoryCheck.ToString())
                    ; //end of RuleFor()
                    // The rule targets a computed expression, so WithName sets the property name
                    // shown in the error to "DemandTypeCriteria".
                    this.RuleFor(x => x.DemandTypeCriteria.Any()).Equal(true).WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "DemandTypeCriteria"))
                    .WithErrorCode(MandatoryCheck.ToString())
                    .WithName("DemandTypeCriteria")
                    ; //end of RuleFor()
                    // Together with the next rule, this means the dates must come as a pair:
                    // setting FinishDate alone flags StartDate, and setting StartDate alone flags
                    // FinishDate.
                    this.RuleFor(x => x.StartDate).NotNull().When(x => x.FinishDate.HasValue)
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "StartDate"))
                    .WithErrorCode(MandatoryCheck.ToString())
                    ; //end of RuleFor()
                    this.RuleFor(x => x.FinishDate).NotNull().When(x => x.StartDate.HasValue)
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "FinishDate"))
                    .WithErrorCode(MandatoryCheck.ToString())
                    ; //end of RuleFor()
                    // A start of March 2 with a finish of March 1 fails with BoundsCheck; equal
                    // dates pass.
                    this.RuleFor(x => x.StartDate).LessThanOrEqualTo(x => x.FinishDate).When(x => x.StartDate.HasValue && x.FinishDate.HasValue)
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(BoundsCheck), "StartDate"))
                    .WithErrorCode(BoundsCheck.ToString())
                    ; //end of RuleFor()
                    // An explicit range replaces DaysToDisplay, so a value of 7 alongside both
                    // dates fails.
                    this.RuleFor(x => x.DaysToDisplay).Equal(MinDaysNumber).When(x => (x.StartDate.HasValue && x.FinishDate.HasValue))
                    .WithMessage(x => _apiErrorCodes.GetMessage(BoundsCheck))
                    .WithErrorCode(BoundsCheck.ToString())
                    ; //end of RuleFor()
                    // This rule and the next apply only when neither date is set; for example,
                    // 1000 fails here and -1 fails below.
                    this.RuleFor(x => x.DaysToDisplay).LessThanOrEqualTo(MaxDaysNumber).When(x => !x.StartDate.HasValue && !x.FinishDate.HasValue)
                    .WithMessage(x => _apiErrorCodes.GetMessage(BoundsCheck))
                    .WithErrorCode(BoundsCheck.ToString())
                    ; //end of RuleFor()
                    this.RuleFor(x => x.DaysToDisplay).GreaterThanOrEqualTo(MinDaysNumber).When(x => !x.StartDate.HasValue && !x.FinishDate.HasValue)
                    .WithMessage(x => _apiErrorCodes.GetMessage(BoundsCheck))
                    .WithErrorCode(BoundsCheck.ToString())
                    ; //end of RuleFor()
                    // Each item goes to its own child validator. ResourceSelector is passed as a
                    // delegate to the resource and workgroup validators, so they read the caller
                    // identity when they validate.
                    this.RuleForEach(x => x.FunctionCriteria.Criterias)
                    .SetValidator(new FunctionCriteriaValidator(_apiErrorCodes, _functionsRepository))
                    ; //end of RuleFor()
                    this.RuleForEach(x => x.DemandTypeCriteria)
                    .SetValidator(new DemandTypeCriteriaValidator(_apiErrorCodes))
                    ; //end of RuleFor()
                    this.RuleForEach(x => x.ResourceCriteria.Criterias)
                    .SetValidator(new ResourceCriteriaValidator(_apiErrorCodes, _resourceManagersRepository, ResourceSelector))
                    ; //end of RuleFor()
                    this.RuleForEach(x => x.WorkgroupCriteria.Criterias)
                    .SetValidator(new WorkgroupCriteriaValidator(_apiErrorCodes, _resourceManagersRepository, ResourceSelector))
                    ; //end of RuleFor()
                    this.RuleForEach(x => x.ResourceRequestStatusCriteria.Criterias)
                    .SetValidator(new ResourceRequestStatusValidator(_apiErrorCodes))
                    ; //end of RuleFor()
                    // At least one resource, workgroup, function or request-status criterion must
                    // exist; DemandTypeCriteria does not count toward this.
                    this.RuleFor(x => x)
                    .Must(x => x.ResourceCriteria.Criterias.Any() || x.WorkgroupCriteria.Criterias.Any() || x.FunctionCriteria.Criterias.Any() || x.ResourceRequestStatusCriteria.Criterias.Any()).WithMessage(x => _apiErrorCodes.GetMessage(MandatoryDemand))
                    .WithErrorCode(MandatoryDemand.ToString())
                    ; //end of RuleFor()
                })
                ; //end of RuleFor()
            });
        }

        #endregion Common

        #region CustomRuleSet
        private void AddCustomRuleSets()
        {
            // These rules run only when a caller asks for this rule set by name; Save and Delete
            // do not include them.
            this.RuleSet("ExceedsDemandItemsLimit", () =>
            {
                // With a DemandItemLimit of 500, a TotalDemandItems of 500 passes and 501 fails.
                this.RuleFor(x => x.TotalDemandItems).LessThanOrEqualTo(_demandCriteriaRuntimeSettings.DemandItemLimit)
                .WithMessage(x => _apiErrorCodes.GetMessage(ExceedsDemandItemsLimit))
                .WithErrorCode(ExceedsDemandItemsLimit.ToString())
                ; //end of RuleFor()       
            });
        }

        #endregion CustomRuleSet

        #region Delete
        private void AddDeleteRules()
        {
            this.RuleSet(EnumValidationRuleSets.Delete.ToString(), () =>
            {
                // Deletion is allowed when the caller created the criteria, or when the criteria
                // are shared and the caller holds the "RFV" feature. The message is formatted with
                // "Delete".
                this.RuleFor(x => x)
                    .Must(x => (x.CreatedBy.Id == ResourceSelector()) || (x.Shared && (_features.Value.Contains("RFV"))))
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(AccessCheck), EnumValidationRuleSets.Delete.ToString()))
                    .WithErrorCode(AccessCheck.ToString())
                    ; //end of RuleFor()
            });
        }
        #endregion Delete

        /// <summary>
        /// TryParse leaves the result as Guid.Empty when the principal name is not a Guid, and the
        /// lazy lookups treat Guid.Empty as having no features and not being a manager.
        /// </summary>
        private static Guid ResourceSelector()
        {
            Guid.TryParse(System.Threading.Thread.CurrentPrincipal.Identity.Name, out var resourceSelector);

            return resourceSelector;
        }
    }
}
