namespace Albezo.BusinessServices.WebEntities.PreferredResources
{
    using FluentValidation;

    /// <inheritdoc/>
    public class PersonalGroupValidator : AbstractValidator<PersonalGroup>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PersonalGroupValidator"/> class.
        /// </summary>
        public PersonalGroupValidator()
        {
            // These rules run when validation asks for the Save rule set, which the preferred
            // resources validator passes on to each group, and they do nothing under Delete.
            this.RuleSet(CommonServices.Framework.EnumValidationRuleSets.Save.ToString(), () =>
            {
                // NotEmpty rejects null, empty and whitespace-only names, and Length caps the name
                // at 255 characters.
                this.RuleFor(x => x.Name).NotEmpty().Length(1, 255);
                // Each resource is validated on its own, and a null Resources collection yields no
                // element errors.
                this.RuleForEach(x => x.Resources).SetValidator(new PreferredResourceValidator());
            });
        }
    }
}
