using System;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents Expense Tree.
    /// </summary>
    public class ExpenseTreeModel : BaseModel
    {
        /// <summary>
        /// Gets or sets AllLocations
        /// </summary>
        public bool AllLocations { get; set; }

        /// <summary>
        /// Gets or sets AllowExpenseOverride
        /// </summary>
        public bool AllowExpenseOverride { get; set; }

        /// <summary>
        /// Gets or sets AllowLocationOverride
        /// </summary>
        public bool AllowLocationOverride { get; set; }

        /// <summary>
        /// Gets or sets AllowNonProjectLocations
        /// </summary>
        public bool AllowNonProjectLocations { get; set; }

        /// <summary>
        /// Gets or sets AllWorkCodes
        /// </summary>
        public bool AllWorkCodes { get; set; }

        /// <summary>
        /// Gets or sets Billable
        /// </summary>
        public bool Billable { get; set; }

        /// <summary>
        /// Gets or sets Customer
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }

        /// <summary>
        /// Gets or sets Engagement
        /// </summary>
        public IdentityModel<Guid> Engagement { get; set; }

        /// <summary>
        /// Gets or sets FedAudit
        /// </summary>
        public bool FedAudit { get; set; }

        /// <summary>
        /// Gets or sets Project
        /// </summary>
        public IdentityModel<Guid> Project { get; set; }

        /// <summary>
        /// Gets or sets WorkCodeCategory
        /// </summary>
        public IdentityModel<Guid> WorkCodeCategory { get; set; }

        /// <summary>
        /// Gets or sets WorkCode
        /// </summary>
        public IdentityModel<Guid>  WorkCode { get; set; }

        /// <summary>
        /// Gets or sets WorkLocationGroup
        /// </summary>
        public IdentityModel<Guid> WorkLocationGroup { get; set; }

        /// <summary>
        /// Gets or sets WorkLocation
        /// </summary>
        public IdentityModel<Guid> WorkLocation { get; set; }
    }
}
