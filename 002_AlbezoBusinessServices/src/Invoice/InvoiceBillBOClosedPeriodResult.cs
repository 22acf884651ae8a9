namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// What a closed period lets a record do (InvoiceCommand.IsInClosedPeriod): CanAlterNever refuses the change.
    /// </summary>
    public enum InvoiceBillBOClosedPeriodResult
    {
        CanAlterNever
    }
}
