/*
 * Carries one qualification row from the third result set read by
 * ContractRepository.GetProjectedResourcesAsync; that method matches ProjectedResourceId against
 * each projected resource to attach its qualifications.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Contract
{
    [Serializable]
    public class ContractProjectedResourceQualificationDTO
    {
        public Guid Code { get; set; }

        public bool Mandatory { get; set; }

        public string Name { get; set; }

        public Guid ProjectedResourceId { get; set; }

        public string RecordTypeDesc { get; set; }

        public int RecordTypeIndex { get; set; }

        public Guid? SkillCategoryCode { get; set; }

        public string SkillCategoryText { get; set; }

        public Guid? SkillCode { get; set; }

        public string SkillText { get; set; }
    }
}
