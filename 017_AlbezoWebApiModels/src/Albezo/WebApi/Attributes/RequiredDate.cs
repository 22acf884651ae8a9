/*
 * Validation attribute for date properties. A null value always fails. With the parameterless
 * constructor every non-null value passes. When built with false, a DateTime or nullable DateTime
 * holding DateTime.MinValue (the default) also fails, and values of any other type pass.
 */
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Attributes
{
    public sealed class RequiredDate : RequiredAttribute
    {
        private readonly bool _allowDefault = true;

        public RequiredDate() { }
        public RequiredDate(bool allowDefault)
        {
            _allowDefault = allowDefault;
        }

        /// <summary>
        /// This override does not call the base class, so RequiredAttribute's own checks do not
        /// run. It returns its fixed message instead of ErrorMessage.
        /// </summary>
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            if (value == null) return new ValidationResult("Date is required.");
            // Under the default setting, DateTime.MinValue is accepted.
            if (_allowDefault) return ValidationResult.Success;

            // Do the type check.
            if (value is DateTime)
            {
                if ((DateTime)value == default) return new ValidationResult("Date is required.");
            }

            DateTime? dt = value as DateTime?;
            if (dt.HasValue)
            {
                if (dt == default(DateTime)) return new ValidationResult("Date is required.");
            }

            return ValidationResult.Success;
        }
    }
}
