/*
 * Runs the demand validators a provider supplies and collects their broken rules into one list.
 * The provider can supply either every validator or only those for the given demand types.
 * Validators run in the order the provider yields them. The run stops right after any validator
 * returns a rule whose code matches the item-cannot-be-locked code, so later validators are
 * skipped.
 */
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandValidators
{
    public class DemandValidationExecuter : IDemandValidationExecuter
    {
        /// <summary>
        /// Compared with BrokenRule.Code as the string "-19", so only a rule whose code is exactly
        /// that text ends validation early.
        /// </summary>
        private const int ItemCannotBeLockedError = -19;

        private readonly IDemandValidationProvider _demandValidationProvider;

        public DemandValidationExecuter(IDemandValidationProvider demandValidationProvider)
        {
            demandValidationProvider.ArgumentIsNotNull("demandValidationProvider");
            _demandValidationProvider = demandValidationProvider;
        }

        public IReadOnlyCollection<BrokenRule> Validate(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            return ExecuteValidators(executionContext, _demandValidationProvider.GetValidators(executionContext));

        }

        public IReadOnlyCollection<BrokenRule> Validate(IExecutionContext executionContext, IEnumerable<DemandType> demandTypes)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            return ExecuteValidators(executionContext,
                                     _demandValidationProvider.GetValidators(executionContext, demandTypes));
        }

        /// <summary>
        /// The result holds the rules of every validator that ran, in run order; if there are no
        /// validators, it is an empty list.
        /// </summary>
        private static IReadOnlyCollection<BrokenRule> ExecuteValidators(IExecutionContext executionContext,
                                                                         IEnumerable<IDemandValidator> validators)
        {
            var brokenRules = new List<BrokenRule>();
            foreach (var demandValidator in validators)
            {
                brokenRules.AddRange(demandValidator.Validate());
                // Checked over the whole accumulated list after each validator. The rules returned
                // by the validator that produced the code are kept in the result, and no further
                // validator is called.
                if (brokenRules.Any(x => x.Code.Equals(ItemCannotBeLockedError.ToString())))
                {
                    break;
                }
            }
            return brokenRules;
        }
    }
}
