/*
 * Holds admin skills and skill categories; the category list always starts empty, while the skill
 * list comes from whichever constructor is used.
 */
using System.Collections.Generic;

namespace Albezo.WebApi.Models.AdminSkill
{
    public class AdminSkillsModel
    {
        public AdminSkillsModel()
        {
            Skills = new List<AdminSkillModel>();
        }

        public AdminSkillsModel(IEnumerable<AdminSkillModel> items)
        {
            // Copies items into a new list, so later changes to the source sequence do not reach
            // Skills; a null argument throws.
            Skills = new List<AdminSkillModel>(items);
        }

        public IList<AdminSkillCategoryModel> Categories { get; set; } = new List<AdminSkillCategoryModel>();

        public IList<AdminSkillModel> Skills { get; set; }
    }
}
