using System;

namespace Albezo.WebApi.Models.ConfigurableFields
{
    /// <summary>
    /// Rules to determine 'hidden', 'read-only', and 'required' field metadata.
    /// Violation blocks save operations. Incorporated with Change Cascade execution.
    /// </summary>
    [Flags]
    public enum ConfigurableFieldsMetadata : short
    {
        MetadataViolation = 1 << 0,
        ConditionalMetadataImpact = 1 << 1,
        ConditionalValueImpact = 1 << 2,
        Hidden = 1 << 3,
        ReadOnly = 1 << 4,
        Mandatory = 1 << 5,
        Trigger = 1 << 6,
        Target = 1 << 7,
        MultiSelect = 1 << 8,
        CodeFormat = 1 << 9,
        TextFormat = 1 << 10,
        NumberFormat = 1 << 11,
        DateFormat = 1 << 12,
    }
}
