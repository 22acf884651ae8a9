using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Attributes
{
    /// <summary>
    /// Used on a collection to ensure it does not have a count of 0 items.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class CollectionCannotBeEmptyAttribute : ValidationAttribute
    {
        /// <summary>
        /// The name of the failing member goes in {0}.
        /// </summary>
        private const string DefaultError = "'{0}' must have at least one element.";

        /// <summary>
        /// Constructor for a collection cannot be empty validator.
        /// </summary>
        public CollectionCannotBeEmptyAttribute() : base(DefaultError)
        { }

        /// <summary>
        /// Returns the string with the substring 'name' substituted for any occurence of '{0}'.
        /// Usually called by DataAnnotationsModelValidator to format the System.ComponentModel.DataAnnotations.ValidationAttribute.ErrorMessage property.
        /// </summary>
        /// <param name="name">A name to prepend to the System.ComponentModel.DataAnnotations.ValidationAttribute.ErrorMessage.</param>
        /// <returns>A localized string describing the error.</returns>
        public override string FormatErrorMessage(string name)
        {
            return string.Format(ErrorMessageString, name);
        }

        /// <summary>
        /// Determines whether the specified value of the object is valid.
        /// </summary>
        /// <param name="value">The value of the object to validate.</param>
        /// <returns>true if the specified value is valid; otherwise, false.</returns>
        public override bool IsValid(object value)
        {
            // Non-collection values and null both fail, so a plain IEnumerable such as a LINQ
            // query is turned down too.
            var collection = value as ICollection;
            return collection != null && collection.Count > 0;
        }
    }
}
