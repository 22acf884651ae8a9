/*
 * Checks the items the common repository returns for the current execution context. It first locks
 * their parent projects, then turns failures reported by the items into broken rules. Validate
 * loads the items once; when there are none it returns at once and requests no locks.
 * ValidateAndAcquireLocks asks for one project lock per distinct ParentId and adds an Error for
 * items whose parent lock was not acquired. CreateBrokenRule then adds one rule for each item that
 * carries all four expected attributes.
 */
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators;
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
	#region Using Directives
	using Albezo.CommonServices;
	using Albezo.CommonServices.Extensions;
	using Albezo.BusinessServices.Repositories.ServiceScheduler;

	using Albezo.BusinessServices.WebEntities.Locks;
	using Albezo.CommonServices.Framework;
	using Albezo.CommonServices.Locking;
	using Albezo.CommonServices.Rules;
	using Albezo.WebApi.Models;
	using Albezo.WebApi.Models.ServiceScheduler;
	using System;
	using System.Collections.Generic;
	using System.Linq;

	#endregion

	/// <summary>
	/// Validator covers common validation
	/// </summary>
	public class CommonValidator : BaseValidator, IServiceSchedulerValidator
	{
		private const int ParameterMissingOrInvalid = -7;
		private const int TaskCannotBeLockedError = -4507;
		private const int CannotBeAssigned = -4508;
		private const int Warning = -4509;
		private readonly IApiErrorCodes _apiErrorCodes;
		private readonly IExecutionContext _executionContext;
		private readonly ICommonValidatorRepository _repository;
		private readonly IEntityLockProvider _entityLockProvider;

		/// <summary>
		/// Initializes a new instance of the <see cref="CommonValidator"/> class.
		/// </summary>
		/// <param name="apiErrorCodes">API error code provider.</param>
		/// <param name="executionContext"> Execution context.</param>
		/// <param name="repository">Repository.</param>
		/// <param name="entityLockProvider">Entity Lock Provider.</param>
		public CommonValidator(IApiErrorCodes apiErrorCodes, IExecutionContext executionContext,
			ICommonValidatorRepository repository, IEntityLockProvider entityLockProvider)
		{
			apiErrorCodes.ArgumentIsNotNull(nameof(apiErrorCodes));
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			repository.ArgumentIsNotNull(nameof(repository));
			entityLockProvider.ArgumentIsNotNull(nameof(entityLockProvider));
			_apiErrorCodes = apiErrorCodes;
			_executionContext = executionContext;
			_repository = repository;
			_entityLockProvider = entityLockProvider;
		}

		/// <summary>
		/// Validates this instance.
		/// </summary>
		/// <returns>Collection of broken rules.</returns>
		public IEnumerable<BrokenRule> Validate()
		{
			// ToList materializes the items so the lock step and the per-item loop use the same
			// items without enumerating the repository result twice.
			var models = _repository.Get(_executionContext).ToList();
			if (!models.Any())
			{
				return BrokenRules;
			}

			ValidateAndAcquireLocks(models);
			foreach (var model in models)
			{
				CreateBrokenRule(model);
			}

			return BrokenRules;
		}

		private void ValidateAndAcquireLocks(IList<ServiceSchedulerItemModel> models)
		{
			// Keeps the first item of each EntityId, so an entity listed several times gets at
			// most one lock error.
			var uniqueByParentId = models.GroupBy(x => x.EntityId).Select(y => y.First()).ToList();
			// Builds one project lock request per distinct ParentId; for example, items with
			// parents P1, P1 and P2 produce two requests.
			var lockRequest = models.GroupBy(x => x.ParentId).ToDictionary(y => y.Key, y => y.Key)
				.Select(x => new
				{
					x.Key,
					LockModel = new LockModel
					{
						AcquiredFrom = RecordLockType.Task,
						EntityId = x.Key,
						EntityType = RecordLockType.Projects,
						IncludeDependentLocks = false
					}
				}).ToDictionary(x => x.Key, x => x);
			// Keeps only the results whose status is not Acquired, keyed by EntityId so they can
			// be matched against each item's ParentId below.
			var failedLockTask = _entityLockProvider.AcquireLock(_executionContext.ResourceId, lockRequest.Select(x => x.Value.LockModel)).Where(x => x.Status != LockStatus.Acquired)
				.ToDictionary(x => x.EntityId, x => x);

			foreach (var model in uniqueByParentId.Where(x => failedLockTask.ContainsKey(x.ParentId)))
			{
				// Items without an Id attribute get no lock error, since the rule is tied to that
				// Id.
				if (model.Attributes.TryGetValue("Id", out var id))
				{
					AddBrokenRule(TaskCannotBeLockedError.ToString(),
						_apiErrorCodes.GetMessage(TaskCannotBeLockedError),
						RecordLockType.Projects.ToString(),
						RuleSeverity.Error,
						(Guid)id,
						model.EntityId,
						model.ResourceId,
						0,
						_apiErrorCodes.GetMessage(CannotBeAssigned));
				}
			}
		}

		private void CreateBrokenRule(ServiceSchedulerItemModel item)
		{
			// Items that lack any of the four attributes add no rule here. The values are unboxed
			// directly, so ErrorCode, FailureType and utcOffset must hold ints and Id must hold a
			// Guid.
			if (item.Attributes.TryGetValue("Id", out var id) &&
				item.Attributes.TryGetValue("utcOffset", out var utc) &&
				item.Attributes.TryGetValue("ErrorCode", out var errorCode) &&
				item.Attributes.TryGetValue("FailureType", out var failure))
			{
				// FailureType becomes the rule's severity. The detail message is the
				// cannot-be-assigned text for an Error and the warning text otherwise.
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
}
