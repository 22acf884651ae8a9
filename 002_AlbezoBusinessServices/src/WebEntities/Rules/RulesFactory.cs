using Albezo.BusinessServices.WebEntities.PreferredResources;
using FluentValidation;
using System;

namespace Albezo.BusinessServices.WebEntities.Rules
{
    /// <summary>
    /// Factory class to return validation rules for a given entity type.
    /// </summary>
    public static class RulesFactory
    {
        /// <summary>
        /// Only PreferredResourcesEntity is mapped; any other type throws NotImplementedException
        /// naming that type.
        /// </summary>
        public static IValidator<T> GetValidator<T>() where T : class
        {
            Type objectType = typeof(T);

            if (objectType == typeof(PreferredResourcesEntity))
            {
                // The cast goes through object because the compiler cannot prove the concrete
                // validator matches IValidator<T>.
                return (IValidator<T>)(object)new PreferredResourcesValidator();
            }

            throw new NotImplementedException(objectType.ToString());
        }
    }
}
