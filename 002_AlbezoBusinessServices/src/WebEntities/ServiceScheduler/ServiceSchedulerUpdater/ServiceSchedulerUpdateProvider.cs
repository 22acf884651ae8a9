/*
 * Saves a service scheduler request only when validation allows it, then publishes what the save
 * changed. Save rejects an empty resource or session id and runs the validator executer. It
 * returns the broken rules unchanged if any is an Error, or if any is a Warning while warnings are
 * not ignored. Otherwise SaveDemand writes the changes inside a committed unit of work and records
 * them in the shared _demandChanges list, which PublishDemandChanges then sends, so the two must
 * run in that order.
 */
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerUpdater
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using Albezo.BusinessServices.Publishers;
	using Albezo.BusinessServices.ResourceScheduling;
	using Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators;
	using Albezo.CommonServices.Extensions;
	using Albezo.CommonServices.Framework;
	using Albezo.CommonServices.Rules;

	/// <summary>
	/// Validates and saves service scheduler changes, then publishes the demand changes.
	/// </summary>
	public class ServiceSchedulerUpdateProvider : IServiceSchedulerUpdateProvider
	{
		private readonly IUnitOfWorkFactory _unitOfWorkFactory;
		private readonly IServiceSchedulerValidatorExecuter _serviceSchedulerValidatorExecuter;
		private readonly IConnectionProvider _connectionProvider;

		/// <summary>
		/// Holds the changes of the latest save so the publish step can read them; as instance
		/// state, each save on the same provider overwrites it.
		/// </summary>
		private readonly List<DemandChange> _demandChanges = new List<DemandChange>();

		/// <summary>
		/// Instantiates Service Scheduler Update Provider
		/// </summary>
		/// <param name="unitOfWorkFactory">Unit of Work Factory</param>
		/// <param name="serviceSchedulerValidatorExecuter">Service Scheduler Validator Executer</param>
		/// <param name="connectionProvider">connectionProvider Provider</param>
		public ServiceSchedulerUpdateProvider(IUnitOfWorkFactory unitOfWorkFactory,
			IServiceSchedulerValidatorExecuter serviceSchedulerValidatorExecuter, IConnectionProvider connectionProvider)
		{
			unitOfWorkFactory.ArgumentIsNotNull(nameof(unitOfWorkFactory));
			serviceSchedulerValidatorExecuter.ArgumentIsNotNull(nameof(serviceSchedulerValidatorExecuter));
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			_unitOfWorkFactory = unitOfWorkFactory;
			_serviceSchedulerValidatorExecuter = serviceSchedulerValidatorExecuter;
			_connectionProvider = connectionProvider;
		}

		/// <inheritdoc />
		public IReadOnlyCollection<BrokenRule> Save(IExecutionContext executionContext, bool ignoreWarnings)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			ignoreWarnings.ArgumentIsNotNull(nameof(ignoreWarnings));

			if (executionContext.ResourceId == Guid.Empty)
			{
				throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
			}

			if (executionContext.SessionId == Guid.Empty)
			{
				throw new ArgumentOutOfRangeException(nameof(executionContext.SessionId));
			}

			var brokenRules = _serviceSchedulerValidatorExecuter.Validate(executionContext);

			// Errors always block the save, and warnings block it only when ignoreWarnings is
			// false. For example, two warnings and no errors return both rules when ignoreWarnings
			// is false, but go on to save when it is true.
			if (brokenRules.Any(x => x.Severity == RuleSeverity.Error) ||
				!ignoreWarnings && brokenRules.Any(x => x.Severity == RuleSeverity.Warning))
			{
				return brokenRules;
			}

			SaveDemand(executionContext);
			PublishDemandChanges(executionContext);
			// An empty list tells the caller that the save and publish went ahead.
			return new List<BrokenRule>();
		}

		private void SaveDemand(IExecutionContext executionContext)
		{
			var serviceSchedulerUpdater = new ServiceSchedulerUpdater();
			using (var unitOfWork = _unitOfWorkFactory.Create(false))
			{
				// Changes are kept in an instance field until they are published; each save
				// starts from an empty list.
				_demandChanges.Clear();
				_demandChanges.AddRange(serviceSchedulerUpdater.Save(executionContext, _connectionProvider).Select(x =>
					new DemandChange
					{
						ChangeType = x.ChangeType,
						EntityId = x.EntityId
					}));
				// If the updater or the commit throws, the exception leaves Save before
				// PublishDemandChanges runs, so nothing is published for a failed save.
				unitOfWork.Commit();
			}
		}

		private void PublishDemandChanges(IExecutionContext executionContext)
		{
			if (!_demandChanges.Any() || executionContext.ResourceId == Guid.Empty ||
				executionContext.SessionId == Guid.Empty)
			{
				return;
			}

			DemandChangePublisher.PublishDemandChanges(executionContext.ResourceId, executionContext.SessionId,
				executionContext.RequestUri,
				_demandChanges, DemandType.ServiceScheduler);
		}
	}
}
