using System;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// This class contains instances of KnowledgeManagementSubcategory.
    /// </summary>
    public class KmSubcategory
    {
        /// <summary>
        /// Gets or sets Description.
        /// </summary>
        /// <value>
        /// The KM's KnowledgeManagementSubcategory Description.
        /// </value>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets Code.
        /// </summary>
        /// <value>
        /// The KM's KnowledgeManagementSubcategory Code.
        /// </value>
        public Guid Code { get; set; }

        /// <summary>
        /// Gets or sets KMCategoryCode.
        /// </summary>
        /// <value>
        /// The KM's KnowledgeManagementCategory Code. This refers to the parent.
        /// </value>
        public Guid KMCategoryCode { get; set; }
    }
}
