using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.AdminSkill
{
    /// <summary>
    /// Skill with its category and competencies.
    /// </summary>
    public class AdminSkillModel : BaseModel
    {
        /// <summary>
        /// Whole category model, not just its id, so a client can show the category without a
        /// second lookup.
        /// </summary>
        public AdminSkillCategoryModel Category { get; set; }

        /// <summary>
        /// Gets or sets the created by resource.
        /// </summary>
        /// <value>The created by.</value>
        public IdentityModel<Guid> CreatedBy { get; set; }

        /// <summary>
        /// Gets or sets the date time of creation.
        /// </summary>
        /// <value>The created on.</value>
        public DateTime CreatedOn { get; set; }

        public string Description { get; set; }

        public string Name { get; set; }

        public Guid SkillId { get; set; }

        /// <summary>
        /// Gets or sets the updated by resource.
        /// </summary>
        /// <value>The updated by.</value>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        /// Gets or sets the date time of last modification.
        /// </summary>
        /// <value>The updated on.</value>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// Gets or sets the indicator flag for deleting entity.
        /// </summary>
        /// <value>The deleted flag.</value>
        public bool Deleted { get; set; }

        /// <summary>
        /// Starts empty so callers can add competencies without a null check; a setter can still
        /// assign null.
        /// </summary>
        public IList<AdminSkillCompetencyModel> Competencies { get; set; } = new List<AdminSkillCompetencyModel>();
    }
}
