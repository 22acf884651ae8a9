using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Marks a property as configurable through the planning (PND) column mapping: the column it
    /// maps to, whether zero is a value, and whether the property is left out for resources without
    /// the PND permission.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class AlbezoPNDConfigurableAttribute : Attribute
    {
        public AlbezoPNDConfigurableAttribute(PNDColumnMap column, bool AllowZeroValue = false, bool OmitPropertyIfNoPNDPermission = false)
        {
            Column = column;
            this.AllowZeroValue = AllowZeroValue;
            this.OmitPropertyIfNoPNDPermission = OmitPropertyIfNoPNDPermission;
        }

        public PNDColumnMap Column { get; }
        public bool AllowZeroValue { get; }
        public bool OmitPropertyIfNoPNDPermission { get; }
    }
}
