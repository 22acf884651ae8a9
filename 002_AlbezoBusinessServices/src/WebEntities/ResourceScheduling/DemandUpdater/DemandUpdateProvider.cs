/*
 * Validates a session's pending demand edits, then saves them, releases the resource's demand-type
 * lock and publishes what changed. Save loads the demand types to validate from one repository and
 * runs the validator. Only when no rule has Error severity does it ask a second repository for the
 * impacted demand types. SaveDemand runs one updater per type inside a single unit of work and
 * collects their changes into the instance list _demandChanges. PublishDemandChanges then sends
 * that list, so it must run after SaveDemand has filled it.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.Locks;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandValidators;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Messaging;
using Albezo.CommonServices.Rules;

#endregion

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public class DemandUpdateProvider : IDemandUpdateProvider
    {
        #region Fields

        /// <summary>
        /// Kept at instance level and cleared at the start of each save, so a publish only
        /// includes the changes of the current call.
        /// </summary>
        private readonly List<DemandChangePublisherArgs> _demandChanges = new List<DemandChangePublisherArgs>();
        private readonly IDemandChangeListenersRepository _demandChangeListenersRepository;
        private readonly IDemandUpdaterFactory _demandUpdaterFactory;
        private readonly IDemandUpdateProviderRepository _demandUpdateProviderRepository;
        private readonly IDemandValidationExecuter _demandValidationExecuter;
        private readonly IDemandValidationProviderRepository _demandValidationProviderRepository;
        private readonly IEntityLockProvider _entityLockProvider;
        private readonly IMessagePublisherFactory _messagePublisherFactory;
        private readonly IPublisherFactory _publisherFactory;
        private readonly ISessionManagerRepository _sessionManagerRepository;
        private readonly IUnitOfWorkFactory _unitOfWorkFactory;

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns the broken rules from validation whether or not anything was saved, so a caller
        /// sees warnings even after a successful save.
        /// </summary>
        public IReadOnlyCollection<BrokenRule> Save(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // ResourceId becomes UpdatedBy on every published change and keys the lock release, so
            // an unset value is rejected before any repository call.
            if (executionContext.ResourceId == default)
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }

            if (executionContext.SessionId == default)
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.SessionId));
            }

            // Validation runs before any write, so an invalid session leaves storage, the lock and
            // listeners untouched.
            var demandTypes = _demandValidationProviderRepository.Get(executionContext);
            var validationResult = _demandValidationExecuter.Validate(executionContext, demandTypes);
            // Only Error severity blocks the save; warnings and other severities pass through and
            // are still returned.
            if (!validationResult.Any(x => x.Severity == RuleSeverity.Error))
            {
                var impactedDemandTypes = _demandUpdateProviderRepository.Get(executionContext);

                // With no impacted types nothing is written, the lock is kept and nothing is
                // published.
                if (impactedDemandTypes.Any())
                {
                    SaveDemand(executionContext, impactedDemandTypes);
                    // Runs only after SaveDemand returns normally; if an updater or the commit
                    // throws, the exception propagates and the lock is neither released nor are
                    // changes published.
                    _entityLockProvider.ReleaseLock(executionContext.ResourceId, RecordLockType.DemandType);
                    PublishDemandChanges(executionContext);
                }
            }

            return validationResult;
        }

        #endregion

        #region Private Methods

        private void PublishDemandChanges(IExecutionContext executionContext)
        {
            // Save has already rejected unset ids, so in practice only an empty change list ends
            // here, for example when every updater reported no changes.
            if (!_demandChanges.Any() || executionContext.ResourceId == default || executionContext.SessionId == default)
            {
                return;
            }

            _publisherFactory.Get(_messagePublisherFactory, _demandChangeListenersRepository, executionContext.ResourceId, executionContext.SessionId, executionContext.RequestUri, _demandChanges).Publish(true);
        }

        /// <summary>
        /// Each change is tagged with the demand type of the updater that produced it and the
        /// saving resource, for example three entities from the project-team updater give three
        /// args with that DemandType and UpdatedBy set to ResourceId.
        /// </summary>
        private void SaveDemand(IExecutionContext executionContext, IEnumerable<DemandType> impactedDemandTypes)
        {
            _demandChanges.Clear();

            // ToList calls the factory exactly once per impacted type, before any unit of work is
            // opened.
            var demandUpdaters = impactedDemandTypes.Select(x => _demandUpdaterFactory.Create(x)).ToList();

            if (!demandUpdaters.Any())
            {
                return;
            }

            // One unit of work covers every updater, and Commit is reached only after all of them
            // have returned without throwing.
            using (var unitOfWork = _unitOfWorkFactory.Create(false))
            {
                foreach (var demandUpdater in demandUpdaters)
                {
                    // Select is lazy, but AddRange enumerates it at once, so each updater's
                    // results are read while the unit of work is still open.
                    var demandChanges = demandUpdater.Save(executionContext).Select(x => new DemandChangePublisherArgs { EntityId = x.EntityId, DemandType = demandUpdater.DemandType, ChangeType = x.ChangeType, UpdatedBy = executionContext.ResourceId });

                    _demandChanges.AddRange(demandChanges);
                }

                unitOfWork.Commit();
            }
        }

        /// <summary>
        /// Every dependency is null-checked with ArgumentIsNotNull before any field is assigned.
        /// </summary>
        public DemandUpdateProvider(IUnitOfWorkFactory unitOfWorkFactory, IDemandUpdaterFactory demandUpdaterFactory, IDemandUpdateProviderRepository demandUpdateProviderRepository, IDemandValidationProviderRepository demandValidationProviderRepository, IDemandValidationExecuter demandValidationExecuter, IEntityLockProvider entityLockProvider, IDemandChangeListenersRepository demandChangeListenersRepository, IPublisherFactory publisherFactory, IMessagePublisherFactory messagePublisherFactory, ISessionManagerRepository sessionManagerRepository)
        {
            unitOfWorkFactory.ArgumentIsNotNull(nameof(unitOfWorkFactory));
            demandUpdaterFactory.ArgumentIsNotNull(nameof(demandUpdaterFactory));
            demandUpdateProviderRepository.ArgumentIsNotNull(nameof(demandUpdateProviderRepository));
            demandValidationProviderRepository.ArgumentIsNotNull(nameof(demandValidationProviderRepository));
            demandValidationExecuter.ArgumentIsNotNull(nameof(demandValidationExecuter));
            entityLockProvider.ArgumentIsNotNull(nameof(entityLockProvider));
            demandChangeListenersRepository.ArgumentIsNotNull(nameof(demandChangeListenersRepository));
            publisherFactory.ArgumentIsNotNull(nameof(publisherFactory));
            messagePublisherFactory.ArgumentIsNotNull(nameof(messagePublisherFactory));
            sessionManagerRepository.ArgumentIsNotNull(nameof(sessionManagerRepository));

            _unitOfWorkFactory = unitOfWorkFactory;
            _demandUpdaterFactory = demandUpdaterFactory;
            _demandUpdateProviderRepository = demandUpdateProviderRepository;
            _demandValidationProviderRepository = demandValidationProviderRepository;
            _demandValidationExecuter = demandValidationExecuter;
            _entityLockProvider = entityLockProvider;
            _demandChangeListenersRepository = demandChangeListenersRepository;
            _publisherFactory = publisherFactory;
            _messagePublisherFactory = messagePublisherFactory;
            _sessionManagerRepository = sessionManagerRepository;
        }

        #endregion
    }
}
