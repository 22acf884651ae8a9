/*
 * Chooses which validators check a service scheduler request and builds them for its execution
 * context. GetValidators rejects a null context and returns a fresh list on each call.
 * CommonValidator comes first, and ResourceLevelingValidator follows only when resource leveling
 * is enabled. The executer runs them in that order and concatenates their broken rules.
 */
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
	#region Using Directives
	using Albezo.CommonServices;
	using Albezo.CommonServices.Extensions;
	using Albezo.BusinessServices.Repositories.ServiceScheduler;
	using Albezo.BusinessServices.WebEntities.Locks;
	using Albezo.CommonServices.Framework;
	using Albezo.CommonServices.Shared;
	using System.Collections.Generic;

	#endregion

	/// <summary>
	/// Provides collection of validator
	/// </summary>
	public class ServiceSchedulerValidatorProvider : IServiceSchedulerValidatorProvider
	{
		/// <summary>
		/// The error code provider and the repositories are only passed on to the validators built
		/// below.
		/// </summary>
		private readonly IApiErrorCodes _apiErrorCodes;
		private readonly IResourceLevelingValidatorRepository _resourceLevelingValidatorRepository;
		private readonly IServerSettingsInfoRepository _serverSettingsInfoRepository;
		private readonly ICommonValidatorRepository _commonValidatorRepository;
		/// <summary>
		/// Held only to be passed to each new CommonValidator, which uses it to lock parent
		/// projects.
		/// </summary>
		private readonly IEntityLockProvider _entityLockProvider;


		/// <summary>
		/// Creates an instance of ServiceSchedulerValidatorProvider
		/// </summary>
		/// <param name="apiErrorCodes">API error code provider.</param>
		/// <param name="serverSettingsInfoRepository">Server Setting repository.</param>
		/// <param name="resourceLevelingValidatorRepository">Repository for ResourceLevelingValidator.</param>
		/// <param name="commonValidatorRepository">Repository for CommonValidator.</param>
		/// <param name="entityLockProvider">Entity Lock Provider.</param>
		public ServiceSchedulerValidatorProvider(IApiErrorCodes apiErrorCodes,
			IServerSettingsInfoRepository serverSettingsInfoRepository,
			IResourceLevelingValidatorRepository resourceLevelingValidatorRepository,
			ICommonValidatorRepository commonValidatorRepository, IEntityLockProvider entityLockProvider)
		{
			apiErrorCodes.ArgumentIsNotNull(nameof(apiErrorCodes));
			serverSettingsInfoRepository.ArgumentIsNotNull(nameof(serverSettingsInfoRepository));
			resourceLevelingValidatorRepository.ArgumentIsNotNull(nameof(resourceLevelingValidatorRepository));
			commonValidatorRepository.ArgumentIsNotNull(nameof(commonValidatorRepository));
			entityLockProvider.ArgumentIsNotNull(nameof(entityLockProvider));
			_apiErrorCodes = apiErrorCodes;
			_serverSettingsInfoRepository = serverSettingsInfoRepository;
			_resourceLevelingValidatorRepository = resourceLevelingValidatorRepository;
			_commonValidatorRepository = commonValidatorRepository;
			_entityLockProvider = entityLockProvider;
		}

		/// <inheritdoc />
		public IEnumerable<IServiceSchedulerValidator> GetValidators(IExecutionContext executionContext)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			// No validator is reused between calls, since each one is bound to the context passed
			// here.
			return LoadDemandValidators(executionContext);
		}

		private IEnumerable<IServiceSchedulerValidator> LoadDemandValidators(IExecutionContext executionContext)
		{
			// CommonValidator is always present, so the common checks run on every request.
			var validators = new List<IServiceSchedulerValidator>
			{
				new CommonValidator(_apiErrorCodes, executionContext, _commonValidatorRepository, _entityLockProvider),
			};
			// The server setting is read on each call rather than held by this provider; when it
			// is false, only CommonValidator runs.
			if (_serverSettingsInfoRepository.Get().EnableResourceLeveling)
			{
				validators.Add(new ResourceLevelingValidator(_apiErrorCodes, executionContext,
					_resourceLevelingValidatorRepository));
			}

			return validators;
		}
	}
}
