using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Marks a property as visible to reports for resources holding the given security feature.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = true)]
    public sealed class ReportVisibleAttribute : Attribute
    {
        public ReportVisibleAttribute(int securityFeature)
        {
            SecurityFeature = securityFeature;
        }

        public int SecurityFeature { get; }
    }
}
