using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    /// <summary>
    /// Validates direct web entity requests to the Demand view infrastructure.
    /// </summary>
    public class DemandViewValidator : AbstractValidator<DemandViewModel>
    {
        /// <summary>
        /// Validation code for access checks.
        /// </summary>
        private const int AccessCheck = -2501;

        /// <summary>
        /// Validation code for mandatory checks.
        /// </summary>
        private const int MandatoryCheck = -2200;

        /// <summary>
        /// Validation code for a view that cannot be deleted.
        /// </summary>
        private const int CannotDelete = -3007;

        /// <summary>
        /// Validation code for maximum characters.
        /// </summary>
        private const int MaximumCharacters = -3008;

        /// <summary>
        /// Validation code for invalid value.
        /// </summary>
        private const int InvalidValues = -3009;

        /// <summary>
        /// Validation code for an invalid group by column.
        /// </summary>
        private const int InvalidGroupBy = -3010;

        /// <summary>
        /// Validation code for having no accessible columns.
        /// </summary>
        private const int NoAccessible = -3011;

        /// <summary>
        /// Validation code for having no column that is not frozen.
        /// </summary>
        private const int NotFrozenColumnRequired = -3012;

        /// <summary>
        /// Validation code for no non-grouping column.
        /// </summary>
        private const int NonGroupingColumnRequired = -3013;

        /// <summary>
        /// Validation code for maximum columns allowed.
        /// </summary>
        private const int MaximumColumns = -3014;

        /// <summary>
        /// Validation code for having hidden column at the group level.
        /// </summary>
        private const int HiddenColumnsAtGroupLevel = -3023;

        /// <summary>
        /// Validation code for having no visible column at the lowest level.
        /// </summary>
        private const int NoVisibleColumnAtLowestLevel = -3024;

        /// <summary>
        /// An instance of an error code repository.
        /// </summary>
        private readonly IApiErrorCodes _apiErrorCodes;

        /// <summary>
        /// Collection of features that the user belongs to.
        /// </summary>
        private readonly Lazy<HashSet<string>> _features;

        /// <summary>
        /// Maximum number of columns.
        /// </summary>
        private readonly int _columnMaximum;

        /// <summary>
        /// Determines if the user is a resource manager.
        /// </summary>
        private readonly Lazy<bool> _resourceManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="DemandViewValidator"/> class.
        /// </summary>
        public DemandViewValidator(IApiErrorCodes apiErrorCodes, IResourceInformationRepository resourceInformationRepository, IResourceSchedulingSettingsProvider resourceSchedulingSettingsProvider)
        {
            // Ensure we received everything we need
            apiErrorCodes.ArgumentIsNotNull();
            resourceInformationRepository.ArgumentIsNotNull();
            resourceSchedulingSettingsProvider.ArgumentIsNotNull();

            // Assign members
            _apiErrorCodes = apiErrorCodes;
            _columnMaximum = resourceSchedulingSettingsProvider.Get().ViewColumnsLimit;
            // Features are loaded only when a rule set first needs them, so a validation that
            // never checks access costs no repository call. An unknown user or a missing resource
            // record gives an empty set, which fails any feature check.
            _features = new Lazy<HashSet<string>>(() => ResourceSelector() == Guid.Empty ? new HashSet<string>() : new HashSet<string>(resourceInformationRepository?.Get(ResourceSelector())?.Features ?? new List<string>()));
            // The short-circuit skips the repository call for Guid.Empty, so an unidentified
            // caller is never a resource manager.
            _resourceManager = new Lazy<bool>(() => ResourceSelector() != Guid.Empty && resourceInformationRepository.IsResourceManager(ResourceSelector()));

            // Configure our validators
            AddCommonRules();
            AddDeleteRules();
            AddCustomRuleSets();
        }

        /// <summary>
        /// Adds a rule set common to all save functions.
        /// </summary>
        private void AddCommonRules()
        {
            RuleSet(EnumValidationRuleSets.AnyValidation.ToString(), () =>
            {
                // Every other save rule depends on this access check, so a caller without the MRV
                // feature who is not a resource manager gets only the access error and no field
                // errors.
                RuleFor(x => x).Must(x => _features.Value.Contains("MRV") || _resourceManager.Value).WithMessage(x => string.Format(_apiErrorCodes.GetMessage(AccessCheck), EnumValidationRuleSets.AnyValidation.ToString())).WithErrorCode(AccessCheck.ToString()).DependentRules(() =>
                {
                    RuleFor(x => x.Name).NotEmpty().WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "Name")).WithErrorCode(MandatoryCheck.ToString());
                    RuleFor(x => x.Name).MaximumLength(255).WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MaximumCharacters), "Name")).WithErrorCode(MaximumCharacters.ToString());

                    RuleFor(x => x).Must(x => x.Columns.Any()).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MandatoryCheck), "Columns")).WithErrorCode(MandatoryCheck.ToString());
                    // The limit is read once from settings in the constructor, so a settings
                    // change takes effect only for newly created validators.
                    RuleFor(x => x.Columns.Count()).LessThanOrEqualTo(_columnMaximum).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(MaximumColumns), "Columns")).WithErrorCode(MaximumColumns.ToString());
                    RuleFor(x => x).Must(x => x.Columns.All(y => !string.IsNullOrWhiteSpace(y.AliasName))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    RuleFor(x => x).Must(x => x.Columns.All(y => !string.IsNullOrWhiteSpace(y.DataType))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    RuleFor(x => x).Must(x => x.Columns.All(y => !string.IsNullOrWhiteSpace(y.EntityLevel))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    // In the common save rules at least one column must be visible. The
                    // HiddenColumnsAtGroupLevel and NoVisibleColumnAtLowestLevel rule sets apply
                    // narrower checks on hidden columns and run only when requested by name.
                    RuleFor(x => x).Must(x => x.Columns.Any(y => !y.IsHidden)).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(NoAccessible), "Columns")).WithErrorCode(NoAccessible.ToString());
                    RuleFor(x => x).Must(x => x.Columns.Any(y => !y.Frozen)).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(NotFrozenColumnRequired), "Columns")).WithErrorCode(NotFrozenColumnRequired.ToString());
                    // This is true for a column unless it groups without being frozen, so every
                    // grouping column must also be frozen. For example, GroupBy=true with
                    // Frozen=false fails.
                    RuleFor(x => x).Must(x => x.Columns.All(y => !y.GroupBy || (y.GroupBy && y.Frozen))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidGroupBy), "Columns")).WithErrorCode(InvalidGroupBy.ToString());
                    // At least one column must be shown at the lowest level, meaning it neither
                    // groups nor is displayed on the group level.
                    RuleFor(x => x).Must(x => x.Columns.Any(y => !y.GroupBy && !y.DisplayOnGroupLevel)).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(NonGroupingColumnRequired), "Columns")).WithErrorCode(NonGroupingColumnRequired.ToString());
                    // These value-list checks call Equals on EntityLevel and DataType after a null check.
                    // FluentValidation does not stop at the earlier whitespace checks, so those
                    // checks do not guard these members.
                    RuleFor(x => x).Must(x => x.Columns.All(y => y.EntityLevel != null && (y.EntityLevel.Equals("item", StringComparison.OrdinalIgnoreCase) || y.EntityLevel.Equals("entity", StringComparison.OrdinalIgnoreCase) || y.EntityLevel.Equals("resource", StringComparison.OrdinalIgnoreCase) || y.EntityLevel.Equals("task", StringComparison.OrdinalIgnoreCase) || y.EntityLevel.Equals("shared", StringComparison.OrdinalIgnoreCase)))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    RuleFor(x => x).Must(x => x.Columns.All(y => y.DataType != null && (y.DataType.Equals("bit", StringComparison.OrdinalIgnoreCase) || y.DataType.Equals("datetime", StringComparison.OrdinalIgnoreCase) || y.DataType.Equals("numeric", StringComparison.OrdinalIgnoreCase) || y.DataType.Equals("nvarchar", StringComparison.OrdinalIgnoreCase) || y.DataType.Equals("uniqueidentifier", StringComparison.OrdinalIgnoreCase) || y.DataType.Equals("varchar", StringComparison.OrdinalIgnoreCase)))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    // An empty or whitespace OperandCode means no aggregation and is allowed. Any
                    // other value must be one of the four listed codes, case-insensitive.
                    RuleFor(x => x).Must(x => x.Columns.All(y => string.IsNullOrWhiteSpace(y.OperandCode) || y.OperandCode.Equals("avg", StringComparison.OrdinalIgnoreCase) || y.OperandCode.Equals("min", StringComparison.OrdinalIgnoreCase) || y.OperandCode.Equals("max", StringComparison.OrdinalIgnoreCase) || y.OperandCode.Equals("sum", StringComparison.OrdinalIgnoreCase))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                    // A blank OrderBy means no sort order and is allowed.
                    RuleFor(x => x).Must(x => x.Columns.All(y => string.IsNullOrWhiteSpace(y.OrderBy) || y.OrderBy.Equals("asc", StringComparison.OrdinalIgnoreCase) || y.OrderBy.Equals("desc", StringComparison.OrdinalIgnoreCase))).WithName("Columns").WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidValues), "Columns")).WithErrorCode(InvalidValues.ToString());
                });
            });
        }

        /// <summary>
        /// Adds a rule set for custom rules.
        /// </summary>
        private void AddCustomRuleSets()
        {
            RuleSet("HiddenColumnsAtGroupLevel", () =>
            {
                // This fails when any column both groups and is hidden.
                RuleFor(x => x).Must(x => !x.Columns.Any(y => y.GroupBy && y.IsHidden)).WithMessage(x => _apiErrorCodes.GetMessage(HiddenColumnsAtGroupLevel)).WithErrorCode(HiddenColumnsAtGroupLevel.ToString());
            });

            RuleSet("NoVisibleColumnAtLowestLevel", () =>
            {
                // This requires a column that is at the lowest level and also visible, which is
                // stricter than the common non-grouping rule.
                RuleFor(x => x).Must(x => x.Columns.Any(y => !y.GroupBy && !y.DisplayOnGroupLevel && !y.IsHidden)).WithMessage(x => _apiErrorCodes.GetMessage(NoVisibleColumnAtLowestLevel)).WithErrorCode(NoVisibleColumnAtLowestLevel.ToString());
            });
        }

        /// <summary>
        /// Adds a rule set to be used when deleting a Demand View.
        /// </summary>
        private void AddDeleteRules()
        {
            RuleSet(EnumValidationRuleSets.Delete.ToString(), () =>
            {
                // System-defined views can never be deleted. Otherwise the creator may delete the
                // view, and for a shared view so may a user with the RFV feature. An unidentified
                // caller matches a creator id only if that id is Guid.Empty.
                RuleFor(x => x).Must(x => !x.SystemDefined && (x.CreatedBy.Id == ResourceSelector() || (x.Shared && _features.Value.Contains("RFV")))).WithMessage(x => string.Format(_apiErrorCodes.GetMessage(CannotDelete), EnumValidationRuleSets.Delete.ToString())).WithErrorCode(CannotDelete.ToString());
            });
        }

        /// <summary>
        /// Reads the current resource id from the thread principal's identity name. When the name
        /// is not a GUID, TryParse leaves Guid.Empty, which the lazy members treat as no user: no
        /// features and not a resource manager.
        /// </summary>
        private static Guid ResourceSelector()
        {
            Guid resourceId;
            Guid.TryParse(Thread.CurrentPrincipal.Identity.Name, out resourceId);
            return resourceId;
        }
    }
}
