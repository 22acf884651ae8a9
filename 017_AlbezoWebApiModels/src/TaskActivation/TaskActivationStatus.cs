namespace Albezo.WebApi.Models.TaskActivation
{
    /// <summary>
    /// NotSet is 0, the default before any activation.
    /// </summary>
    public enum TaskActivationStatus : short
    {
        NotSet,
        Pending,
        Processing,
        Complete,
        Cancel,
        Exception,
        ValidationErrorReset,
        // States of the save that follows activation, after the first seven.
        Saving,
        Error,
        SavingError
    }
}
