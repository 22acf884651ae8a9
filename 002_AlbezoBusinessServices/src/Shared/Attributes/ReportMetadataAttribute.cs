using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Names the report metadata a class or property is described by.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property)]
    public sealed class ReportMetadataAttribute : Attribute
    {
        public ReportMetadataAttribute(ReportMetadataType type)
        {
            Type = type;
        }

        public ReportMetadataType Type { get; }
    }
}
