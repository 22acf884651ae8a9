/*
 * Describes one suggested resource: its available effort, its function, an optional margin, and
 * its skills with their competencies, reusing ResourceSkillDTO.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.Resource;

namespace Albezo.BusinessServices.Repositories.ResourceSuggestion
{
    public class ResourceSuggestionDTO
    {
        public decimal AvailableEffort { get; set; }
        public Guid? FunctionId { get; set; }
        public string FunctionName { get; set; }
        public decimal? Margin { get; set; }
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public IList<ResourceSkillDTO> Skills { get; set; }= new List<ResourceSkillDTO>();
    }
}
