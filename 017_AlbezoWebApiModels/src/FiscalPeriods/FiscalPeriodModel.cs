using Albezo.WebApi.Models;
using System;

namespace Albezo.WebApi.Models.FiscalPeriods
{
    /// <summary>
    /// Represents Fiscal Period
    /// </summary>
    public class FiscalPeriodFilterModel : BaseModel
    {
        /// <summary>
        ///Getter and Setter for Fiscal Period
        /// </summary>
        public IdentityModel<Guid?> FiscalPeriod { get; set; }
        /// <summary>
        ///Getter and Setter for Fiscal Period Billing Office
        /// </summary>
        public IdentityModel<Guid?> FPBillingOffice { get; set; }
        /// <summary>
        ///Getter and Setter for Fiscal Period End Date
        /// </summary>
        public DateTime? EndDate { get; set; }
        /// <summary>
        ///Getter and Setter for Fiscal Period Start Date 
        /// </summary>
        public DateTime? StartDate { get; set; }
        /// <summary>
        ///Getter and Setter for Fiscal Year 
        /// </summary>
        public IdentityModel<Guid?> FiscalYear { get; set; }
    }

    /// <summary>
    /// Represents the already existing FiscalPeriod
    /// </summary>
    public class FiscalPeriodModel
    {
        /// <summary>
        /// Getter and Setter for the FiscalPeriod GUID
        /// </summary>
        public IdentityModel<Guid> FiscalPeriod { get; set; }

        /// <summary>
        /// Getter and Setter for the offsetStart
        /// </summary>
        public int OffsetStart { get; set; }

        /// <summary>
        /// Getter and Setter for the OffsetEnd
        /// </summary>
        public int OffsetEnd { get; set; }

        /// <summary>
        /// Getter and Setter for the FiscalPeriod Name
        /// </summary>
        public string PeriodName { get; set; }
    }

}
