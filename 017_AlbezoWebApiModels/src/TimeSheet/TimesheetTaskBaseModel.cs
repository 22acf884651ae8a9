/*
 * Supplies the booking context shared by timesheet task models: the customer, engagement and
 * project, and a default work code and location with their category and group. It also carries the
 * all-codes and all-locations flags, the two override flags and FedAudit.
 */
using System;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimesheetTaskBaseModel : BaseModel
    {
        public bool AllLocations { get; set; }
        public bool AllWorkCodes { get; set; }
        public IdentityModel<Guid> Customer { get; set; }
        public IdentityModel<Guid> Engagement { get; set; }
        public bool FedAudit { get; set; }
        public IdentityModel<Guid> Project { get; set; }        
        public IdentityModel<Guid> WorkCode { get; set; }
        public IdentityModel<Guid> WorkCodeCategory { get; set; }
        /// <summary>
        /// Each override flag sits beside the work code or location selection it concerns.
        /// </summary>
        public bool WorkCodeOverride { get; set; }
        public IdentityModel<Guid> WorkLocation { get; set; }
        public IdentityModel<Guid> WorkLocationGroup { get; set; }
        public bool WorkLocationOverride { get; set; }
    }
}
