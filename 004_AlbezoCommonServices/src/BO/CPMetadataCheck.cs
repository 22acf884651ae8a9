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
        CheckWhenDirty = 2
    }
}
