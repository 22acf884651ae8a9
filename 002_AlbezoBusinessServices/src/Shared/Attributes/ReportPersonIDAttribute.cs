using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Marks a property holding a person's id for reports; ChangeField marks the id of the person
    /// who changed the record.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class ReportPersonIDAttribute : Attribute
    {
        public bool ChangeField { get; set; }
    }
}
