using System;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// This class contains instances of KmCategory.
    /// </summary>
    public class KmCategory
    {
        /// <summary>
        /// Gets or sets Description.
        /// </summary>
        /// <value>
        /// The KM's Category Description.
        /// </value>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets Code.
        /// </summary>
        /// <value>
        /// The KM's Category Code.
        /// </value>        
        public Guid Code { get; set; }
    }
}
