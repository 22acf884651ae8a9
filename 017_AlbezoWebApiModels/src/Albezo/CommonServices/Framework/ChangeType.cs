namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// How a demand entity changed, as published to the demand change listeners.
    /// </summary>
    public enum ChangeType
    {
        Update,
        Updated,
        Modify,
        Modified,
        Edit,
        Changed,
        EntityChange,
        Delete,
        Deleted,
        CSLADelete
    }
}
