#region

using System;
using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models
{
    /// <summary>
    /// Stored token record; every property is a data member, so the JSON of a token (its
    /// encrypted content) carries them all.
    /// </summary>
    [DataContract]
    public class TokenModel : BaseModel
    {
        [DataMember]
        public string ApiKey { get; set; }
        /// <summary>
        /// A single character holds the application type. Its default is '\0'.
        /// </summary>
        [DataMember]
        public char ApplicationType { get; set; }
        [DataMember]
        public IdentityModel<Guid> CreatedBy { get; set; }
        [DataMember]
        public DateTime? CreatedOn { get; set; }
        [DataMember]
        public string Description { get; set; }
        [DataMember]
        public string EnhancedSessionId { get; set; }
        [DataMember]
        public DateTime? ExpiresOn { get; set; }
        [DataMember]
        public DateTime? LastAccessedOn { get; set; }
        [DataMember]
        public Guid ResourceId { get; set; }
        [DataMember]
        public string Scheme { get; set; }
        [DataMember]
        public Guid TokenId { get; set; }
    }
}
