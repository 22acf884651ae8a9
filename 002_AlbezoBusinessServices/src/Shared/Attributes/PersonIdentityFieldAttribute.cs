using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Marks a property whose identity field names a person.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class PersonIdentityFieldAttribute : Attribute
    {
    }
}
