using System;
using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Rules;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    /// <summary>
    /// Basic validation checker.
    /// </summary>
    public abstract class BaseValidator
    {
        #region constructors

        protected BaseValidator()
        {
        }

        #endregion constructors

        #region protected properties

        /// <summary>
        /// Gets the broken rules.
        /// </summary>
        /// <value>
        /// The broken rules.
        /// </value>
        protected IList<BrokenRule> BrokenRules { get; } = new List<BrokenRule>();

        #endregion protected properties

        #region protected methods

        /// <summary>
        /// Adds a broken rule.
        /// </summary>
        /// <param name="code">The code.</param>
        /// <param name="description">The description.</param>
        /// <param name="property">The property.</param>
        /// <param name="severity">The severity.</param>
        /// <param name="id">The identifier.</param>
        /// <param name="entityId">The entity unique identifier.</param>
        protected void AddBrokenRule(string code, string description, string property, RuleSeverity severity, int id, Guid entityId)
        {
            var brokenRule = new BrokenRule
            {
                Code = code,
                Description = description,
                Property = property,
                Severity = severity
            };

            // Id and EntityId are stored as attributes rather than properties, so callers can tell
            // which item broke the rule.
            brokenRule.AddAttributes(new Dictionary<string, object>
            {
                { "Id", id },
                { "EntityId", entityId }
            });

            // Rules build up for the whole life of the validator instance, and nothing here ever
            // clears them, so a reused validator reports earlier failures as well.
            this.BrokenRules.Add(brokenRule);
        }

        /// <summary>
        /// Adds a broken rule of a scheduled item: besides its id and entity, the resource it is scheduled for, the day
        /// (UTC offset) it fails on and a further message.
        /// </summary>
        protected void AddBrokenRule(string code, string description, string property, RuleSeverity severity, Guid id, Guid entityId, Guid resourceId, int utcOffset, string message)
        {
            var brokenRule = new BrokenRule
            {
                Code = code,
                Description = description,
                Property = property,
                Severity = severity
            };

            brokenRule.AddAttributes(new Dictionary<string, object>
            {
                { "Id", id },
                { "EntityId", entityId },
                { "ResourceId", resourceId },
                { "UtcOffset", utcOffset },
                { "Message", message }
            });

            this.BrokenRules.Add(brokenRule);
        }

        #endregion protected methods
    }
}
