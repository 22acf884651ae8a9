/*
 * Holds a saved demand view: its columns plus the name, owner, sharing, default and system flags,
 * and audit fields.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class DemandViewModel
    {
        /// <summary>
        /// Copies items into a new list, so later changes to the source sequence do not alter
        /// Columns.
        /// </summary>
        public DemandViewModel(IEnumerable<DemandViewColumnModel> items) =>
            this.Columns = new List<DemandViewColumnModel>(items);
        public DemandViewModel() => this.Columns = new List<DemandViewColumnModel>();

        /// <summary>
        /// Names of the validator rule sets for hidden columns (the entity passes them by nameof).
        /// </summary>
        public const string HiddenColumnsAtGroupLevel = nameof(HiddenColumnsAtGroupLevel);

        public const string NoVisibleColumnAtLowestLevel = nameof(NoVisibleColumnAtLowestLevel);

        /// <summary>
        /// Settable, unlike the get-only Criterias lists in the criteria models, so it can be
        /// replaced or set to null after construction.
        /// </summary>
        public ICollection<DemandViewColumnModel> Columns { get; set; }

        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        public Guid Id { get; set; }

        public string Name { get; set; }

        public bool IsDefault { get; set; }

        public IdentityModel<Guid> Resource { get; set; }

        public bool Shared { get; set; }

        public bool SystemDefined { get; set; }

        /// <summary>
        /// UpdatedBy and UpdatedOn are nullable while the created fields are not, so a view that
        /// was never updated can leave them null.
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        public DateTime? UpdatedOn { get; set; }
    }
}
