/*
 * Per-contract settings: the RR-prefixed switches, the CrGLTime and DrGLTime references,
 * ExpenseGLA, Lm and Rraf, two revenue totals, and audit fields.
 */
namespace Albezo.WebApi.Models.Contract
{
    public class ContractRevRecInfoModel : BaseModel
    {
        public IdentityModel<Guid> Contract { get; set; }

        public bool CostCenterType { get; set; }

        public string? CostCenterTypeDescription { get; set; }

        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        public IdentityModel<Guid?>? CrGLTime { get; set; }

        public IdentityModel<Guid?>? DrGLTime { get; set; }

        public IdentityModel<string?> ExpenseGLA { get; set; }

        public decimal? Lm { get; set; }

        public decimal? Rraf { get; set; }

        public DateTime? RRAfterDate { get; set; }

        /// <summary>
        /// The same six RR switches appear on BudgetRevisionModel. Nothing in these models copies
        /// values between the two sets.
        /// </summary>
        public bool RRChg { get; set; }

        public bool RRDel { get; set; }

        public bool RRExpChg { get; set; }

        public bool RRNoChg { get; set; }

        public bool RROn { get; set; }

        public bool RRTimeChg { get; set; }

        public decimal? TotRev { get; set; }

        public decimal? TotRevOnTime { get; set; }

        public IdentityModel<Guid?>? UpdatedBy { get; set; }

        public DateTime? UpdatedOn { get; set; }
    }
}
