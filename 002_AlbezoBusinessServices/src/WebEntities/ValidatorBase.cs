#region Albezo

using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using FluentValidation;
using FluentValidation.Results;

#endregion

namespace Albezo.BusinessServices.WebEntities
{
    /// <summary>
    /// Provides a base from which validators can be formed on a given entity
    /// </summary>
    /// <typeparam name="T">Entity to validate</typeparam>
    public abstract class ValidatorBase<T>
    {
        private readonly BrokenRuleCollection _brokenRules = new BrokenRuleCollection();
        private readonly IValidator<T> _validator;

        protected ValidatorBase(IValidator<T> validator)
        {
            _validator = validator;
        }

        public IReadOnlyCollection<BrokenRule> BrokenRules => _brokenRules;

        /// <summary>
        /// Runs the rule sets the flags name (Default, Add, ...) and, for a save, those common to every save, in one pass,
        /// so a child validator of one of them runs its rules of the others too.
        /// </summary>
        protected void ValidateEntity(T entity, EnumValidationRuleSets ruleSets)
        {
            ValidateEntity(entity, new[] { ruleSets.WithCommonRuleSets().ToString() });
        }

        /// <summary>
        /// A validator that reads the caller's context (IValidatorContext) is handed it before the rule sets run.
        /// </summary>
        protected void ValidateEntity(T entity, IExecutionContext executionContext, EnumValidationRuleSets ruleSets)
        {
            if (_validator is IValidatorContext validatorContext)
            {
                validatorContext.ExecutionContext = executionContext;
            }

            ValidateEntity(entity, ruleSets);
        }

        /// <summary>
        /// Clears earlier results first, so BrokenRules only ever reflects the most recent call; an
        /// empty ruleSets leaves it empty.
        /// </summary>
        protected void ValidateEntity(T entity, IEnumerable<string> ruleSets)
        {
            _brokenRules.Clear();

            // Each rule set runs as its own validation pass, so a rule listed in two sets can add
            // the same broken rule twice.
            IEnumerable<BrokenRule> errors = from ruleSet in ruleSets let validationResult = _validator.Validate(entity, ruleSet: ruleSet) from error in validationResult.Errors select new BrokenRule(error.ErrorMessage, error.ErrorCode, error.PropertyName);

            foreach (BrokenRule error in errors)
            {
                _brokenRules.Add(error);
            }
        }
    }
}
