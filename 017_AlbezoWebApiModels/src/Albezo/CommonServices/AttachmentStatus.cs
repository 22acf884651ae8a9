namespace Albezo.CommonServices
{
    /// <summary>
    /// Attachment state of an expense (ExpenseModel.Attachmentstatus). No caller names a value.
    /// </summary>
    public enum AttachmentStatus
    {
    }
}
