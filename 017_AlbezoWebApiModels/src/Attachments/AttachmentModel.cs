using System.ComponentModel.DataAnnotations;
using Albezo.WebApi.Attributes;

namespace Albezo.WebApi.Models.Attachments
{
    /// <summary>
    /// An uploaded file tied to a primary entity and, optionally, to more.
    /// </summary>
    public class AttachmentModel : BaseModel
    {
        public AttachmentModel()
        {
            SecondaryIds = new List<Guid>();
        }

        /// <summary>
        /// The buffer containing the file content.
        /// </summary>
        [Required]
        public byte[] Attachment { get; set; }

        /// <summary>
        /// The unique identitifer for the attachment.
        /// </summary>
        public Guid AttachmentId { get; set; }

        /// <summary>
        /// False turns down an all-zero creator id as well as null.
        /// </summary>
        [RequiredGuid(false)]
        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        public string Description { get; set; }

        [Required]
        public string FileName { get; set; }

        public string Href { get; set; }

        public string MediaType { get; set; }

        public Guid PrimaryId { get; set; }

        /// <summary>
        /// Made in the constructor, but the public setter allows null.
        /// </summary>
        public IList<Guid> SecondaryIds { get; set; }

        /// <summary>
        /// The updated by user's identifier
        /// </summary>
        public IdentityModel<Guid?>? UpdatedBy { get; set; }
    }
}
