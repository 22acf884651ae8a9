/*
 * Holds the single revenue-recognition row that ContractRepository.GetRevRecInfoAsync reads with
 * QueryFirstOrDefaultAsync, with Dapper matching columns to properties by name. The boolean flags
 * default to false, and the nullable ids, amounts and dates stay null when the row leaves them
 * empty.
 */
using System;
using Albezo.CommonServices.BO.DataTypes;
using Csla;

namespace Albezo.BusinessServices.Repositories.Contract

{
     [Serializable]
    public class ContractRevRecDTO
    {
        public Guid ContractId { get; set; }

        public string ContractName { get; set; }

        public bool CostCenterType { get; set; }

        public Guid CreatedBy { get; set; }

        public string CreatedByName { get; set; }

        public DateTime CreatedOn { get; set; }

        public Guid? CrGLTime { get; set; }

        public string CrGLTimeName { get; set; }

        public Guid? DrGLTime { get; set; }

        public string DrGLTimeName { get; set; }

        public string ExpenseGLA { get; set; }

        public string ExpenseGLAName { get; set; }

        public decimal? Lm { get; set; }

        public decimal? Rraf { get; set; }

        /// <summary>
        /// RRAfterDate is nullable DateTime, like UpdatedOn, while CreatedOn is not nullable.
        /// </summary>
        public DateTime? RRAfterDate { get; set; }

        public bool RRChg { get; set; }

        public bool RRDel { get; set; }

        public bool RRExpChg { get; set; }

        public bool RROn { get; set; }

        public bool RRTimeChg { get; set; }

        public decimal? TotRev { get; set; }

        public decimal? TotRevOnTime { get; set; }

        public Guid? UpdatedBy { get; set; }

        public string UpdatedByName { get; set; }

        public DateTime? UpdatedOn { get; set; }
    }
}
