#region Albezo

using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using FluentValidation.Results;

#endregion

namespace Albezo.BusinessServices.WebEntities
{
    /// <summary>
    /// Base entity for working with web api entities.
    /// </summary>
    /// <typeparam name="TId">Entity id type.</typeparam>
    public abstract class WebEntityBase<TId> : IEntity<TId>
    {
        #region Instance Variables

        private readonly BrokenRuleCollection _brokenRules = new BrokenRuleCollection();

        #endregion

        #region IEntity<TId> implementation

        /// <summary>
        /// Implementers supply the id type; the base class keeps no id storage of its own.
        /// </summary>
        public abstract TId Id { get; set; }

        #endregion

        #region Public methods

        public IReadOnlyCollection<BrokenRule> BrokenRules => _brokenRules;

        /// <summary>
        /// True when at least one broken rule was collected; an empty collection means none were
        /// recorded.
        /// </summary>
        public bool HasBrokenRules => _brokenRules.Count > 0;

        /// <summary>
        /// Runs the entity's rules of the given rule set (with those common to every save, see WithCommonRuleSets); the
        /// rules it breaks replace those of an earlier call, and the entity may be saved when it breaks none.
        /// </summary>
        public bool IsSavable(EnumValidationRuleSets ruleSet)
        {
            _brokenRules.Clear();

            foreach (var error in ValidateEntity(ruleSet.WithCommonRuleSets()).Errors)
            {
                _brokenRules.Add(new BrokenRule(error.ErrorMessage, error.ErrorCode, error.PropertyName));
            }

            return !HasBrokenRules;
        }

        #endregion

        protected abstract ValidationResult ValidateEntity(EnumValidationRuleSets ruleSet);
    }
}
