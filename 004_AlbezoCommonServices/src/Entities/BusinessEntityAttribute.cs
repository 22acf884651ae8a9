using System;

namespace Albezo.CommonServices.Entities
{
    /// <summary>
    /// Names, on a metadata key class, the prefix of its entity's fields and the method that
    /// updates the entity.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public sealed class BusinessEntityAttribute : Attribute
    {
        public string FieldPrefix { get; set; }

        public string UpdateMethod { get; set; }
    }
}
