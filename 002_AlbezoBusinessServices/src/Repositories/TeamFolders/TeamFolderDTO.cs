/*
 * Carries one team folder's stored fields as plain settable properties, with no logic of its own.
 */
using System;

namespace Albezo.BusinessServices.Repositories.TeamFolders
{
    /// <summary>
    /// A team folder as the repository reads it; the web API turns it into a TeamFolderModel.
    /// </summary>
    public class TeamFolderDTO
    {
        public Guid TeamFolderId { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public Guid CreatedById { get; set; }
        public string CreatedByName { get; set; }
        public DateTime CreatedOn { get; set; }
        public bool Deleted { get; set; }
        /// <summary>
        /// EntityId is nullable, so a folder need not belong to an entity.
        /// </summary>
        public Guid? EntityId { get; set; }
        public string EntityType { get; set; }
        public Guid? LeaderId { get; set; }
        public string LeaderName { get; set; }
        public bool Public { get; set; }
        public int Unread { get; set; }
        /// <summary>
        /// The Updated fields are nullable, so a folder never updated leaves them null, unlike the
        /// non-nullable Created fields.
        /// </summary>
        public Guid? UpdatedById { get; set; }
        public string UpdatedByName { get; set; }
        public DateTime? UpdatedOn { get; set; }
        public string ExternalUrl { get; set; }
        public bool PublicGuestAccess { get; set; }
    }
}
