/*
 * Service-level terms for one contract, customer, product and request type: the window they apply
 * in, the response figures and the audit fields.
 */
namespace Albezo.WebApi.Models.Contract
{
    public class ContractRequestSLAModel : BaseModel
    {
        /// <summary>
        /// By24x7 is a separate switch beside the optional start and end day and time strings.
        /// </summary>
        public bool By24x7 { get; set; }

        public IdentityModel<Guid> Contract { get; set; }

        public IdentityModel<Guid> Customer { get; set; }

        public Guid ContractSLA { get; set; }

        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// EffectiveDate is non-nullable, so it always holds a value, while ExpiryDate may be null.
        /// </summary>
        public DateTime EffectiveDate { get; set; }

        public string? EndDay { get; set; }

        public string? EndTime { get; set; }

        public decimal? Escalation { get; set; }

        public DateTime? ExpiryDate { get; set; }

        public string? License { get; set; }

        public bool Onsite { get; set; }

        public IdentityModel<Guid?>? Priority { get; set; }

        public IdentityModel<Guid> Product { get; set; }

        public IdentityModel<string?> RequestType { get; set; }

        /// <summary>
        /// Resolution, Response and Escalation are optional decimals, and no unit is stated here.
        /// </summary>
        public decimal? Resolution { get; set; }

        public decimal? Response { get; set; }

        public string? StartDay { get; set; }

        public string? StartTime { get; set; }

        public IdentityModel<string?> TimeZone { get; set; }

        public IdentityModel<Guid?>? UpdatedBy { get; set; }

        public DateTime? UpdatedOn { get; set; }
    }
}
