/*
 * Validates a criteria model under the Common rule set. A feature check on the calling resource
 * runs first, and only when it passes do the range, presence and commit rules run. The feature set
 * is loaded lazily from the resource repository using ExecutionContext's resource id, so
 * ExecutionContext must be assigned before validation starts. Each failure message is a format
 * string from the error code service, filled with the rule set name or the offending property
 * name.
 */
using FluentValidation;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.WorkforcePlanning;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
	public class CriteriaValidator : AbstractValidator<CriteriaModel>, IValidatorContext
	{
		private const int AccessCheck = -2501;
		private const int BoundsCheck = -2201;
		private const int MandatoryCheck = -2200;
		private readonly Albezo.CommonServices.IApiErrorCodes _apiErrorCodes;
		private readonly System.Lazy<HashSet<string>> _features;
		private readonly IResourceInformationRepository _resourceInformationRepository;

		public CriteriaValidator(Albezo.CommonServices.IApiErrorCodes apiErrorCodes, IResourceInformationRepository resourceInformationRepository)
		{
			_apiErrorCodes = apiErrorCodes ?? throw new System.ArgumentNullException(nameof(apiErrorCodes));
			_resourceInformationRepository = resourceInformationRepository ?? throw new System.ArgumentNullException(nameof(resourceInformationRepository));
			// PublicationOnly does not cache a thrown exception, so a NotAuthorizedException
			// raised before ExecutionContext is set does not block a later retry.
			_features = new System.Lazy<HashSet<string>>(FeaturesFactory, System.Threading.LazyThreadSafetyMode.PublicationOnly);

			AddCommonRules();
		}

		public IExecutionContext ExecutionContext { get; set; }

		private void AddCommonRules()
		{
			RuleSet(EnumValidationRuleSets.Common.ToString(), () =>
			{
				// DependentRules means a caller lacking the feature gets only the access error,
				// with no range or presence errors added.
				RuleFor(x => x)
					.Must(x => _features.Value.Contains("MRV"))
					.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(AccessCheck), EnumValidationRuleSets.Common.ToString()))
					.WithErrorCode(AccessCheck.ToString())
					.DependentRules(() =>
					{
						// Inclusive range, so 0 and 120 pass while -1 or 121 fail.
						RuleFor(x => x.DaysFromToday)
							.GreaterThanOrEqualTo(0).LessThanOrEqualTo(120)
							.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(BoundsCheck), nameof(x.DaysFromToday)))
							.WithErrorCode(BoundsCheck.ToString());

						// Zero is rejected because the lower bound is strict, while 999 is still
						// accepted.
						RuleFor(x => x.OverbookedThreshold)
							.GreaterThan(0).LessThanOrEqualTo(999)
							.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(BoundsCheck), nameof(x.OverbookedThreshold)))
							.WithErrorCode(BoundsCheck.ToString());

						// This rule and the next mirror each other, so at least one of the two
						// lists must be non-empty. If both are empty, both errors are reported.
						RuleFor(x => x.ResourceCriteria.Criterias.Count).GreaterThan(0)
							.When(x => x.WorkgroupCriteria.Criterias.Count.Equals(0))
							.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), nameof(x.ResourceCriteria)))
							.WithErrorCode(MandatoryCheck.ToString());

						RuleFor(x => x.WorkgroupCriteria.Criterias.Count).GreaterThan(0)
							.When(x => x.ResourceCriteria.Criterias.Count.Equals(0))
							.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), nameof(x.WorkgroupCriteria)))
							.WithErrorCode(MandatoryCheck.ToString());

						// When task-assignment commit is off, calendar commit must be on, so at
						// least one commit option stays enabled.
						RuleFor(x => x.CommitDemandCalendar).Equal(true)
							.When(x => x.CommitDemandTaskAssignment.Equals(false))
							.WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), nameof(x.CommitDemandCalendar)))
							.WithErrorCode(MandatoryCheck.ToString());
					});
			});
		}

		private HashSet<string> FeaturesFactory()
		{
			// Reached only on first access to _features.
			if (ExecutionContext == null)
			{
				throw new NotAuthorizedException();
			}

			var features = _resourceInformationRepository.Get(ExecutionContext.ResourceId)?.Features;

			// A missing resource or a null feature list yields an empty set, so the access rule
			// fails instead of throwing.
			return new HashSet<string>(features ?? Enumerable.Empty<string>());
		}
	}
}
