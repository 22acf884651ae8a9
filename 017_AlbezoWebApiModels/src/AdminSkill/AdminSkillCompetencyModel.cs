using System;

namespace Albezo.WebApi.Models.AdminSkill
{
    /// <summary>
    /// Competency under a skill, carrying both the skill and its category as identity references.
    /// </summary>
    public class AdminSkillCompetencyModel : BaseModel
    {
        /// <summary>
        /// Gets or sets the get skill competency id
        /// </summary>
        public Guid CompetencyId { get; set; }

        /// <summary>
        /// Gets or sets the skill
        /// </summary>
        public IdentityModel<Guid> SkillId { get; set; }

		/// <summary>
		/// Gets or sets the skill category
		/// </summary>
		public IdentityModel<Guid> SkillCategoryId { get; set; }

		/// <summary>
		/// Gets or sets the skill competency name
		/// </summary>
		public string Name { get; set; }

        /// <summary>
        /// Gets or sets the skill competency description
        /// </summary>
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
