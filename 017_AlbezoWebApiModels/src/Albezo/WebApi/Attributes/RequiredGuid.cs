/*
 * Validation attribute for Guid values and identity-model wrappers. A null value always fails.
 * With allowDefault false, Guid.Empty fails whether it arrives as a Guid, a nullable Guid, or the
 * Id of an IdentityModel<Guid> or IdentityModel<Guid?>. AttachmentModel.CreatedBy uses it with
 * false.
 */
using System.ComponentModel.DataAnnotations;
using Albezo.WebApi.Models;

namespace Albezo.WebApi.Attributes
{
    public sealed class RequiredGuid : RequiredAttribute
    {
        private readonly bool _allowDefault = true;

        public RequiredGuid() { }

        public RequiredGuid(bool allowDefault)
        {
            _allowDefault = allowDefault;
        }

        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            if (value == null) return new ValidationResult("Guid is required.");
            // This runs before any type test, so the parameterless form only rejects null.
            if (_allowDefault) return ValidationResult.Success;

            // Do the type check.
            if (value is Guid)
            {
                if ((Guid)value == default) return new ValidationResult("Guid is required.");
            }

            Guid? guid = value as Guid?;
            if (guid.HasValue)
            {
                if (guid == default(Guid)) return new ValidationResult("Guid is required.");
            }

            // For identity models the Guid sits in Id, not in the value itself. A value of any
            // other type falls through to success.
            IdentityModel<Guid> model = value as IdentityModel<Guid>;
            if (model != null)
            {
                if (model.Id == default) return new ValidationResult("Guid is required.");
            }

            IdentityModel<Guid?> modelNullable = value as IdentityModel<Guid?>;

            if (modelNullable != null)
            {
                if (modelNullable.Id == default(Guid)) return new ValidationResult("Guid is required.");
            }
            return ValidationResult.Success;
        }
    }
}
