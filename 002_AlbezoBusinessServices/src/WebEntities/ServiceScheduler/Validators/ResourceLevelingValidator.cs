/*
 * Turns the items from the resource leveling repository into broken rules, one item at a time.
 * Each item must carry Id, utcOffset, ErrorCode and FailureType. Every missing or non-int value
 * adds its own parameter Error that names the attribute. Only an item with all four valid gets the
 * rule built from its own ErrorCode and FailureType.
 */
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators;
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
	#region Using Directives
	using Albezo.CommonServices;
	using Albezo.CommonServices.Extensions;
	using Albezo.BusinessServices.Repositories.ServiceScheduler;
	using Albezo.CommonServices.Framework;
	using Albezo.CommonServices.Rules;
	using Albezo.WebApi.Models.ServiceScheduler;
	using System;
	using System.Collections.Generic;

	#endregion

	/// <summary>
	/// Validator covers resource leveling validation
	/// </summary>
	public class ResourceLevelingValidator : BaseValidator, IServiceSchedulerValidator
	{
		private const int ParameterMissingOrInvalid = -7;
		private const int CannotBeAssigned = -4508;
		private const int Warning = -4509;
		private readonly IApiErrorCodes _apiErrorCodes;
		private readonly IExecutionContext _executionContext;
		private readonly IResourceLevelingValidatorRepository _repository;

		/// <summary>
		/// Initializes a new instance of the <see cref="ResourceLevelingValidator"/> class.
		/// </summary>
		/// <param name="apiErrorCodes">API error code provider.</param>
		/// <param name="executionContext"> Execution context.</param>
		/// <param name="repository">Repository.</param>
		public ResourceLevelingValidator(IApiErrorCodes apiErrorCodes, IExecutionContext executionContext,
			IResourceLevelingValidatorRepository repository)
		{
			apiErrorCodes.ArgumentIsNotNull(nameof(apiErrorCodes));
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			repository.ArgumentIsNotNull(nameof(repository));
			_apiErrorCodes = apiErrorCodes;
			_executionContext = executionContext;
			_repository = repository;
		}

		/// <summary>
		/// Validates this instance.
		/// </summary>
		/// <returns>Collection of broken rules.</returns>
		public IEnumerable<BrokenRule> Validate()
		{
			// The repository result is enumerated once, and rules accumulate across all items, so
			// one call can report problems for many items.
			foreach (var model in _repository.Get(_executionContext))
			{
				CreateBrokenRule(model);
			}

			return BrokenRules;
		}

		private void CreateBrokenRule(ServiceSchedulerItemModel item)
		{
			var hasError = false;
			// Only the presence of Id is checked; when it is missing, the rule is tied to
			// Guid.Empty.
			if (!item.Attributes.TryGetValue("Id", out var id))
			{
				AddBrokenRule(ParameterMissingOrInvalid.ToString(),
					_apiErrorCodes.GetMessage(ParameterMissingOrInvalid),
					"Id",
					RuleSeverity.Error,
					Guid.Empty,
					item.EntityId,
					item.ResourceId,
					0,
					string.Empty);
				hasError = true;
			}

			// When Id is missing, id is null here, so this rule and the later ones fall back to
			// Guid.Empty. utcOffset must be a boxed int, so any other numeric type counts as
			// invalid.
			if (!item.Attributes.TryGetValue("utcOffset", out var utc) || !(utc is int))
			{
				AddBrokenRule(ParameterMissingOrInvalid.ToString(),
					_apiErrorCodes.GetMessage(ParameterMissingOrInvalid),
					"utcOffset",
					RuleSeverity.Error,
					(Guid)(id ?? Guid.Empty),
					item.EntityId,
					item.ResourceId,
					0,
					string.Empty);
				hasError = true;
			}

			if (!item.Attributes.TryGetValue("ErrorCode", out var errorCode) || !(errorCode is int))
			{
				AddBrokenRule(ParameterMissingOrInvalid.ToString(),
					_apiErrorCodes.GetMessage(ParameterMissingOrInvalid),
					"ErrorCode",
					RuleSeverity.Error,
					(Guid)(id ?? Guid.Empty),
					item.EntityId,
					item.ResourceId,
					0,
					string.Empty);
				hasError = true;
			}

			if (!item.Attributes.TryGetValue("FailureType", out var failure) || !(failure is int))
			{
				AddBrokenRule(ParameterMissingOrInvalid.ToString(),
					_apiErrorCodes.GetMessage(ParameterMissingOrInvalid),
					"FailureType",
					RuleSeverity.Error,
					(Guid)(id ?? Guid.Empty),
					item.EntityId,
					item.ResourceId,
					0,
					string.Empty);
				hasError = true;
			}

			// Returning here stops the final rule from unboxing absent or invalid values. For
			// example, an item that lacks utcOffset and ErrorCode yields two -7 rules and nothing
			// else.
			if (hasError)
			{
				return;
			}

			// The severity comes from FailureType. The detail message is the cannot-be-assigned
			// text for an Error and the warning text otherwise.
			AddBrokenRule(errorCode.ToString(),
				_apiErrorCodes.GetMessage((int)errorCode),
				"FailureType",
				(RuleSeverity)failure,
				(Guid)id,
				item.EntityId,
				item.ResourceId,
				(int)utc,
				_apiErrorCodes.GetMessage((RuleSeverity)failure == RuleSeverity.Error ? CannotBeAssigned : Warning));
		}
	}
}
