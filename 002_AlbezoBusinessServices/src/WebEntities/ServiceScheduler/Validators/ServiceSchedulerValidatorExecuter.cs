namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
	using Albezo.CommonServices.Extensions;
	using Albezo.CommonServices.Framework;
	using System.Collections.Generic;

	/// <summary>
	/// Validator that executes all validators
	/// </summary>
	public class ServiceSchedulerValidatorExecuter : IServiceSchedulerValidatorExecuter
	{
		private readonly IServiceSchedulerValidatorProvider _serviceSchedulerValidatorProvider;

		/// <summary>
		/// Instantiate Service scheduler validator executer
		/// </summary>
		/// <param name="serviceSchedulerValidatorProvider">Service scheduler validator Provider.</param>
		public ServiceSchedulerValidatorExecuter(IServiceSchedulerValidatorProvider serviceSchedulerValidatorProvider)
		{
			serviceSchedulerValidatorProvider.ArgumentIsNotNull(nameof(serviceSchedulerValidatorProvider));
			_serviceSchedulerValidatorProvider = serviceSchedulerValidatorProvider;
		}

		/// <summary>
		/// Validates using the specified execution context.
		/// </summary>
		/// <param name="executionContext">The execution context.</param>
		/// <returns>Read only collection of Broken rules.</returns>
		public IReadOnlyCollection<BrokenRule> Validate(IExecutionContext executionContext)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			// The validator list is built per call, because each validator is bound to this
			// execution context.
			var validators = _serviceSchedulerValidatorProvider.GetValidators(executionContext);
			return ExecuteValidators(executionContext, validators);
		}

		private static IReadOnlyCollection<BrokenRule> ExecuteValidators(IExecutionContext executionContext,
			IEnumerable<IServiceSchedulerValidator> validators)
		{
			var brokenRules = new List<BrokenRule>();
			// Rules from all validators are concatenated in provider order; there is no
			// de-duplication, and a validator that adds no rules contributes nothing.
			foreach (var validator in validators)
			{
				brokenRules.AddRange(validator.Validate());
			}

			return brokenRules;
		}
	}
}
