using System;

namespace Albezo.WebApi.Models.AdminSkill
{
    /// <summary>
    /// Category in the skills catalogue; AdminSkillModel.Category holds one of these.
    /// </summary>
    public class AdminSkillCategoryModel : BaseModel
    {
        /// <summary>
        /// Identifies the category; the same value appears in
        /// AdminSkillCompetencyModel.SkillCategoryId.
        /// </summary>
        public Guid SkillCategoryId { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the date time of creation.
        /// </summary>
        /// <value>The created on.</value>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Gets or sets the created by resource.
        /// </summary>
        /// <value>The created by.</value>
        public IdentityModel<Guid> CreatedBy { get; set; }

        /// <summary>
        /// Gets or sets the date time of last modification.
        /// </summary>
        /// <value>The updated on.</value>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// Gets or sets the updated by resource.
        /// </summary>
        /// <value>The updated by.</value>
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        /// Gets or sets the indicator flag for deleting entity.
        /// </summary>
        /// <value>The deleted flag.</value>
        public bool Deleted { get; set; }
    }
}
