namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Role in which a resource approves expense reports.
    /// </summary>
    public enum ApproverTypes
    {
        PM,
        PF,
        FinalApprover
    }
}
