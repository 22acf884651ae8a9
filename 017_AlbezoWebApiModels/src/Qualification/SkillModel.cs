namespace Albezo.WebApi.Models.Qualification
{
    #region Namespace(s) Referenced
    using System;
    using System.Collections.Generic;
    #endregion Namespace(s) Referenced

    /// <summary>
    /// Skill Information.
    /// </summary>
    public class SkillModel
    {
        /// <summary>
        /// Gets/Sets skills.
        /// </summary>
        public IdentityModel<Guid> Skill;

        /// <summary>
        /// Gets SkillCompetencies.
        /// </summary>
        public IList<IdentityModel<Guid>> SkillCompetencies { get; set; } = new List<IdentityModel<Guid>>();
    }
}
