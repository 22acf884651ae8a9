/*
 * Declares storage operations for administered skills, skill categories and skill competencies:
 * one parameterless Get reads the whole set into AdminSkillsModel, and each of the three kinds has
 * its own get, add, update and delete.
 */
namespace Albezo.BusinessServices.Repositories.AdminSkill
{
    using System;

    using Albezo.WebApi.Models.AdminSkill;

    public interface IAdminSkillRepository
    {
        AdminSkillsModel Get();

        AdminSkillModel GetSkill(Guid skillId);

        AdminSkillCompetencyModel GetSkillComp(Guid compId);

        AdminSkillCategoryModel GetSkillCat(Guid catId);

        AdminSkillModel AddSkill(AdminSkillModel entity);

        AdminSkillCategoryModel AddCategory(AdminSkillCategoryModel entity);

        AdminSkillCompetencyModel AddCompetency(AdminSkillCompetencyModel entity);

        AdminSkillModel UpdateSkill(AdminSkillModel entity);

        AdminSkillCategoryModel UpdateCategory(AdminSkillCategoryModel entity);

        AdminSkillCompetencyModel UpdateCompetency(AdminSkillCompetencyModel entity);

        /// <summary>
        /// Add and update calls return a model of the same type, while delete calls take the acting
        /// resource identifier alongside the item identifier and return a model of the deleted
        /// kind.
        /// </summary>
        AdminSkillModel DeleteSkill(Guid skillId, Guid resourceId);

        AdminSkillCategoryModel DeleteCategory(Guid catId, Guid resourceId);

        AdminSkillCompetencyModel DeleteCompetency(Guid compId, Guid resourceId);
    }
}
