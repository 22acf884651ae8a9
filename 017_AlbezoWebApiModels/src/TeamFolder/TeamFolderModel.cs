/*
 * Describes a team folder: its identity and description, an optional linked entity ID with its
 * entity type as text, a leader, and the creator and updater with their dates. It also holds the
 * visibility and guest access flags, an external URL and an unread count.
 */
using System;

namespace Albezo.WebApi.Models.TeamFolder
{
    public class TeamFolderModel : BaseModel
    {
        public IdentityModel<Guid> CreatedBy { get; set; }
        public DateTime CreatedOn { get; set; }
        public bool Deleted { get; set; }
        public string Description { get; set; }
        public Guid? EntityId { get; set; }
        public string EntityType { get; set; }
        /// <summary>
        /// Nullable identities allow a folder with no leader or updater; UpdatedOn is nullable to
        /// match.
        /// </summary>
        public IdentityModel<Guid?> LeaderId { get; set; }
        public bool Public { get; set; }
        public IdentityModel<Guid> TeamFolder { get; set; }
        public int Unread { get; set; }
        public IdentityModel<Guid?> UpdatedBy { get; set; }
        public DateTime? UpdatedOn { get; set; }
        public string ExternalUrl { get; set; }
        public bool PublicGuestAccess { get; set; }
    }
}
