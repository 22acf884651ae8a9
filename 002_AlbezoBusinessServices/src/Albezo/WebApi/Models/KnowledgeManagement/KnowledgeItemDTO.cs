/*
 * Carries one knowledge item's title and description, its attached file's id, name and
 * description, and who created it and when. The updater id and update time are nullable, unlike
 * the creator fields, so an item never updated can leave them null.
 */
using System;

namespace Albezo.WebApi.Models.KnowledgeManagement
{
    public class KnowledgeItemDTO
    {
        public Guid AttachmentId { get; set; }
        public string CreatedByAlternateName { get; set; }
        public Guid CreatedById { get; set; }
        public string CreatedByName { get; set; }
        public DateTime CreatedOn { get; set; }
        public string Description { get; set; }
        public string FileDescription { get; set; }
        public string FileName { get; set; }
        public string Title { get; set; }
        public string UpdatedByAlternateName { get; set; }
        public Guid? UpdatedById { get; set; }
        public string UpdatedByName { get; set; }
        public DateTime? UpdatedOn { get; set; }
    }
}
