namespace Albezo.WebApi.Models.Contract
{
    /// <summary>
    /// Splits billing of a main contract onto a split contract by percentage.
    /// </summary>
    public class ContractSplitBillingRuleModel : BaseModel
    {
        public IdentityModel<Guid> MainContract { get; set; }

        public IdentityModel<Guid> Customer { get; set; }

        public bool? InSplitBillingOverride { get; set; }

        public IdentityModel<Guid> MainContact { get; set; }

        /// <summary>
        /// The percentage of billing set against the split contract.
        /// </summary>
        public decimal Percentage { get; set; }

        public IdentityModel<Guid> SplitContract { get; set; }
    }
}
