/*
 * Validates a preferred-resources entity by named rule set. Save checks the entity id and runs the
 * group and resource validators on each item. It also requires every group member to appear in the
 * entity's own resource list. Delete checks only the id. The default constructor loads the message
 * text used for the membership rule.
 */
#region Imports

using FluentValidation;

using System;
using System.Linq;

#endregion

namespace Albezo.BusinessServices.WebEntities.PreferredResources
{
    public class PreferredResourcesValidator : AbstractValidator<PreferredResourcesEntity>
    {
        #region Constructors

        /// <summary>
        /// Loads only the one message the membership rule needs, then defers to the main
        /// constructor.
        /// </summary>
        public PreferredResourcesValidator()
            : this(CommonServices.BO.Globalization.PageContentNameValueList.GetStrings(new[] { 56599 }))
        {
        }

        public PreferredResourcesValidator(CommonServices.BO.Globalization.IPageContentNameValueList validationMessages)
        {
            RuleSet(CommonServices.Framework.EnumValidationRuleSets.Save.ToString(),
                () =>
                {
                    RuleFor(x => x.Id).NotEqual(Guid.Empty);
                    RuleForEach(x => x.Groups).SetValidator(new PersonalGroupValidator());
                    RuleForEach(x => x.Resources).SetValidator(new PreferredResourceValidator());
                    // The predicate receives the whole entity, so each group can be checked
                    // against the top-level Resources. A failure carries the state
                    // "predicate_error" and the loaded message.
                    RuleForEach(x => x.Groups).Must((entity, group) => HaveValidGroupMembers(entity, group))
                        .WithState(x => "predicate_error")
                        .WithMessage(validationMessages.GetPageContentValue(56599));
                });

            RuleSet(CommonServices.Framework.EnumValidationRuleSets.Delete.ToString(),
                () =>
                {
                    RuleFor(x => x.Id).NotEqual(Guid.Empty);
                });
        }

		#endregion Constructors

        #region Private Methods

        /// <summary>
        /// Intersect yields distinct ids, so the counts match only when a group's ids are distinct
        /// and all appear in entity.Resources. For example, group {A,B} against resources {A,B,C}
        /// gives 2 == 2 and passes. Group {A,A} gives 2 against 1 and fails, as does {A,D}.
        /// </summary>
        private static bool HaveValidGroupMembers(PreferredResourcesEntity entity, PersonalGroup group)
        {
            return group.Resources.Count() == entity.Resources.Select(x => x.Id).Intersect(group.Resources.Select(x => x.Id)).Count();
        }

        #endregion Private Methods
    }
}
