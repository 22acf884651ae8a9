/*
 * Gives a short view of a resource: name, job title, picture, presence flags, and links to
 * workgroups and the ReportsTo record.
 */
using System;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Resource
{
    [DataContract]
    public class ResourceSummaryModel : BaseModel
    {
        [DataMember]
        public string FirstName { get; set; }
        [DataMember]
        public IdentityModel<Nullable<Guid>> GlobalWorkgroup { get; set; }
        [DataMember]
        public string JobTitle { get; set; }
        [DataMember]
        public string LastName { get; set; }
        /// <summary>
        /// Online and OutOfOffice wrap their bool in IdentityModel, unlike the plain ShowPicture
        /// flag.
        /// </summary>
        [DataMember]
        public IdentityModel<bool> Online { get; set; }

        [DataMember]
        public IdentityModel<bool> OutOfOffice { get; set; }
        [DataMember]
        public string Picture { get; set; }
        /// <summary>
        /// ReportsTo, GlobalWorkgroup and Workgroup wrap nullable Guids and may be empty, while
        /// Resource needs a Guid.
        /// </summary>
        [DataMember]
        public IdentityModel<Nullable<Guid>> ReportsTo { get; set; }
        [DataMember]
        public IdentityModel<Guid> Resource { get; set; }
        [DataMember]
        public IdentityModel<string> ResourceType { get; set; }
        [DataMember]
        public bool ShowPicture { get; set; }
        [DataMember]
        public IdentityModel<Nullable<Guid>> Workgroup { get; set; }
    }
}
