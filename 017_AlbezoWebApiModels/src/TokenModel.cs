#region

using System;
using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models
{
    /// <summary>
    /// Stored token record. None of the properties is marked [DataMember], so a data-contract
    /// serializer emits nothing for this type.
    /// </summary>
    [DataContract]
    public class TokenModel : BaseModel
    {
        public string ApiKey { get; set; }
        /// <summary>
        /// A single character holds the application type. Its default is '\0'.
        /// </summary>
        public char ApplicationType { get; set; }
        public IdentityModel<Guid> CreatedBy { get; set; }
        public DateTime? CreatedOn { get; set; }
        public string Description { get; set; }
        public string EnhancedSessionId { get; set; }
        public DateTime? ExpiresOn { get; set; }
        public DateTime? LastAccessedOn { get; set; }
        public Guid ResourceId { get; set; }
        public string Scheme { get; set; }
        public Guid TokenId { get; set; }
    }
}
