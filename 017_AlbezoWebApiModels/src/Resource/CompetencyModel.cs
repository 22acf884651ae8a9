namespace Albezo.WebApi.Models.Resource
{
    /// <summary>
    /// Competency held under a skill (ResourceSkillModel, ResourceRequestSkillModel). No caller
    /// reads or sets a member.
    /// </summary>
    public class CompetencyModel : BaseModel
    {
    }
}
