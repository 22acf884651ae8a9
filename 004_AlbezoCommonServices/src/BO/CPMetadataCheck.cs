namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// Determines which metadata checks are performed.
    /// </summary>
    // ReSharper disable once InconsistentNaming
    public enum CPMetadataCheck
    {
        /// <summary>
        /// Perform all checks.
        /// </summary>
        CheckAll = 0,

        /// <summary>
        /// Bypass all checks.
        /// </summary>
        BypassAll = 1,

        /// <summary>
        /// Check mandatory fields only.
        /// </summary>
        OnlyMandatory = 2,

        /// <summary>
        /// Check duplicates only.
        /// </summary>
        OnlyDuplicate = 3,

        /// <summary>
        /// Perform all checks except mandatory fields.
        /// </summary>
        CheckAllButMandatory = 4
    }

    /// <summary>
    /// Determines when metadata checks are performed.
    /// </summary>
    // ReSharper disable once InconsistentNaming
    public enum CPMetadataMode
    {
        /// <summary>
        /// Always check.
        /// </summary>
        CheckAlways = 0,

        /// <summary>
        /// Check when the object is new.
        /// </summary>
        CheckWhenNew = 1,

        /// <summary>
        /// Check when the object is dirty.
        /// </summary>
        CheckWhenDirty = 2,

        /// <summary>
        /// Further modes the entities name; no caller shows their numbers, and the metadata rules check them as
        /// CheckAlways.
        /// </summary>
        All = 3,
        Authored = 4,
        BackendValidation = 5,
        Complex = 6,
        Create = 7,
        Edit = 8,
        EntityEditor = 9,
        EntityRules = 10,
        ForObjectMetadata = 11,
        Full = 12,
        IgnoreMetadataMode = 13,
        None = 14,
        NotForUse = 15,
        Page = 16,
        PlanningService = 17,
        ReadOnly = 18,
        Scheduled = 19,
        SmartInput = 20,
        TrueAndRequired = 21,
        UI = 22
    }
}
