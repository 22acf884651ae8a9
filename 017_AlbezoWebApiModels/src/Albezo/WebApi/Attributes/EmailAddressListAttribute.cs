using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Albezo.WebApi.Attributes
{
    /// <summary>
    /// Used on a list of strings to ensure every item is a valid email address.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class EmailAddressListAttribute : ValidationAttribute
    {
        private const string defaultError = "'{0}' contains an invalid email address.";

        /// <summary>
        /// Constructor for an email address list validator.
        /// </summary>
        public EmailAddressListAttribute() : base(defaultError)
        { }

        /// <summary>
        /// Returns the string with the substring 'name' substituted for any occurence of '{0}'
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
            // Made on each call; it holds no state between calls.
            EmailAddressAttribute emailAttribute = new EmailAddressAttribute();

            // An array of strings passes this cast, but IEnumerable<string> alone does not.
            var collection = value as IList<string>;
            // An empty list passes, since All over no items is true; pair this with
            // CollectionCannotBeEmpty to ask for at least one item.
            return collection != null && collection.All(email =>
                emailAttribute.IsValid(email));
        }
    }
}
