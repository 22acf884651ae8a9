using System;

namespace Albezo.WebApi.Models.KnowledgeManagement
{
    /// <summary>
    /// Represents Knowledge Item.
    /// </summary>
    public class KnowledgeItemModel : BaseModel
    {
        /// <summary>
        /// Getter and Setter of CreatedBy
        /// </summary>
        public IdentityModel<Guid> CreatedBy { get; set; }
        /// <summary>
        /// Getter and Setter of CreatedOn
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// Getter and Setter of Description
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// Getter and Setter of FileDescription
        /// </summary>
        public string FileDescription { get; set; }
        /// <summary>
        /// Getter and Setter of FileName
        /// </summary>
        public string FileName { get; set; }
        /// <summary>
        /// Getter and Setter of KnowledgeManagement
        /// </summary>
        public IdentityModel<Guid> KnowledgeManagement { get; set; }
        /// <summary>
        /// Getter and Setter of UpdatedBy
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }
        /// <summary>
        /// Getter and Setter of UpdatedOn
        /// </summary>
        public DateTime? UpdatedOn { get; set; }
    }
}
