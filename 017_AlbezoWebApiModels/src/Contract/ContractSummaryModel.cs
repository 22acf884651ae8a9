namespace Albezo.WebApi.Models.Contract
{
    /// <summary>
    /// Read-only totals for one contract, shown as a summary.
    /// </summary>
    public class ContractSummaryModel : BaseModel
    {
        public IdentityModel<Guid> Contract { get; set; }

        /// <summary>
        /// The committed contract amount.
        /// </summary>
        public decimal ContractAmount { get; set; }

        /// <summary>
        /// The contract status.
        /// </summary>
        public IdentityModel<string> ContractStatus { get; set; }

        /// <summary>
        /// The contract currency.
        /// </summary>
        public IdentityModel<string> Currency { get; set; }

        public IdentityModel<Guid> Customer { get; set; }

        /// <summary>
        /// These counts come from the server; the model neither computes nor checks them.
        /// </summary>
        public int NumberOfActiveProjects { get; set; }

        public int NumberOfCompletedProjects { get; set; }

        /// <summary>
        /// The total payment amounts applied to all contract invoices.
        /// </summary>
        public decimal TotalAmountPaid { get; set; }

        /// <summary>
        /// The total billed amount derived based on the committed budget and its related budget revision billing amount.
        /// </summary>     
        public decimal TotalBilledAmount { get; set; }
    }
}
