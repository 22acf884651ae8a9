namespace Albezo.WebApi.Models.Qualification
{
    #region Namespace(s) Referenced
    using System.Collections.Generic;
    #endregion Namespace(s) Referenced

    /// <summary>
    /// Skill Category.
    /// </summary>
    public class SkillCategoryModel
    {
        /// <summary>
        /// Gets/Sets skillCategory.
        /// </summary>
        public IdentityModel<System.Guid> SkillCategory;

        /// <summary>
        /// Gets skills.
        /// </summary>
        public IList<SkillModel> Skills { get; set; } = new List<SkillModel>();
    }
}
