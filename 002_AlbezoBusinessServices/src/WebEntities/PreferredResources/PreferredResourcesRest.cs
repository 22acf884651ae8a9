/*
 * Models a set of preferred resources. The entity holds associated workgroups, personal groups and
 * resources. It checks itself with a FluentValidation validator that is either passed in or taken
 * from the rules factory. Each personal group keeps its own PreferredResource list. A workgroup
 * carries a feature set and Refresh and Remove flags that cannot both be on.
 * PreferredResourceValidator requires a non-empty id on save.
 */
#region Imports

using FluentValidation;

using System;
using System.Collections.Generic;

#endregion

namespace Albezo.BusinessServices.WebEntities.PreferredResources
{
    public class AssociatedWorkgroup
    {
        /// <summary>
        /// Readonly field exposed through Features, so callers can add and remove features but
        /// cannot replace the set. Duplicate feature names are kept once.
        /// </summary>
        private readonly HashSet<string> _features = new HashSet<string>();
        private bool _refresh;
        private bool _remove;

        public ISet<string> Features => _features;

        /// <summary>
        /// Setting true turns Remove off, so at most one of the two flags is on. Setting false is
        /// ignored, so Refresh stays true until Remove is set true.
        /// </summary>
        public bool Refresh
        {
            get { return _refresh; }
            set
            {
                if (!value)
                    return;

                _remove = false;
                _refresh = true;
            }
        }

        /// <summary>
        /// Mirrors Refresh: setting true turns Refresh off, and setting false changes nothing.
        /// </summary>
        public bool Remove
        {
            get { return _remove; }
            set
            {
                if (!value)
                    return;

                _refresh = false;
                _remove = true;
            }
        }

        public Guid WorkgroupId { get; set; }
        public bool IncludeChildren { get; set; }
    }
    public class PersonalGroup
    {
        /// <summary>
        /// Created once and exposed without a setter, so members are added to this list rather than
        /// a new one.
        /// </summary>
        private readonly List<PreferredResource> _resources = new List<PreferredResource>();

        public string Description { get; set; }

        public Guid GroupId { get; set; }

        public string Name { get; set; }

        public IList<PreferredResource> Resources => _resources;
    }

    public class PersonalGroupMember
    {
        public Guid GroupId { get; set; }

        public Guid PResourceId { get; set; }
    }


    public class PreferredResource : CommonServices.BO.DataTypes.CPIdentityField<Guid>
    {
        private readonly HashSet<string> _features = new HashSet<string>();

        public decimal ConversionToDay { get; set; }

        public ISet<string> Features => _features;
    }

    public class PreferredResourcesEntity : WebEntityBase<Guid>
    {
		/// <summary>
		/// The three lists start empty so callers can fill them at once. A null validator falls
		/// back to the factory's PreferredResourcesEntity validator.
		/// </summary>
		public PreferredResourcesEntity(IValidator<PreferredResourcesEntity> validator = null)
        {
            AssociatedWorkgroups = new List<AssociatedWorkgroup>();
            Groups = new List<PersonalGroup>();
            Resources = new List<PreferredResource>();

            _validator = validator ?? Rules.RulesFactory.GetValidator<PreferredResourcesEntity>();
        }
        
        /// <summary>
        /// Internal setters keep code outside this assembly from swapping these lists.
        /// </summary>
        public IList<AssociatedWorkgroup> AssociatedWorkgroups { get; internal set; }

        public IList<PersonalGroup> Groups { get; internal set; }

        public override Guid Id { get; set; }

        public IList<PreferredResource> Resources { get; internal set; }
		
        /// <summary>
        /// Passes the rule set enum's name as text, so Save runs only the rules declared under
        /// RuleSet("Save").
        /// </summary>
        protected override FluentValidation.Results.ValidationResult ValidateEntity(CommonServices.Framework.EnumValidationRuleSets ruleSet)
        {
            return _validator.Validate(this, ruleSet: ruleSet.ToString());
        }

        #region Validation

        private FluentValidation.IValidator<PreferredResourcesEntity> _validator;
        /// <summary>
        /// Assigning a validator here changes what ValidateEntity runs from then on.
        /// </summary>
        public IValidator<PreferredResourcesEntity> Validator
        {
            get
            {
                return _validator;
            }
            set
            {
                _validator = value;
            }
        }

        #endregion Validation

    }

    public class PreferredResourceValidator : AbstractValidator<PreferredResource>
    {
        public PreferredResourceValidator()
        {
            // Only the Save rule set holds a rule, so validating under any other rule set name
            // finds nothing to fail.
            RuleSet(CommonServices.Framework.EnumValidationRuleSets.Save.ToString(),
                () =>
                {
                    RuleFor(x => x.Id).NotEqual(Guid.Empty);
                });
        }
    }
}
