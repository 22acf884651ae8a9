/*
 * Holds a resource's contact, address, working-day and audit details as a serializable transfer
 * object with no behavior of its own. Links to related records such as country, location, province
 * and time zone are stored as IdentityModel wrappers keyed by string or Guid.
 */
using System;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Resource
{    
    /// <summary>
    /// Under the data contract, only members tagged DataMember are serialized, so a new property
    /// without the tag is silently left out.
    /// </summary>
    [DataContract]
    public class ResourceModel : BaseModel
    {
        [DataMember]
        public string Address { get; set; }      
        [DataMember]
        public string AlternateName { get; set; }
        [DataMember]
        public string City { get; set; }
        [DataMember]
        public IdentityModel<string> Country { get; set; }
        [DataMember]
        public IdentityModel<Guid> CreatedBy { get; set; }
        /// <summary>
        /// These DateTime fields are not nullable, so an unset value is sent as DateTime.MinValue
        /// instead of being left out.
        /// </summary>
        [DataMember]
        public DateTime CreatedOn { get; set; }
        [DataMember]
        public DateTime DayEndTime { get; set; }
        [DataMember]
        public DateTime DayStartTime { get; set; }     
        [DataMember]
        public string FaxNumber { get; set; }        
        [DataMember]
        public string JobTitle { get; set; }       
        [DataMember]
        public IdentityModel<Guid> Location { get; set; }       
        [DataMember]
        public string MobilePhoneNumber { get; set; }      
        [DataMember]
        public string OfficePhoneNumber { get; set; }       
        [DataMember]
        public string OfficePhoneNumberExtension { get; set; }
        [DataMember]
        public string PostalCode { get; set; } 
        [DataMember]
        public IdentityModel<Guid> Province { get; set; }       
        [DataMember]
        public IdentityModel<Guid> Resource { get; set; }       
        [DataMember]
        public IdentityModel<string> TimeZone { get; set; }      
        /// <summary>
        /// UpdatedBy wraps a nullable Guid, so it can hold an empty updater id, while CreatedBy
        /// cannot.
        /// </summary>
        [DataMember]
        public IdentityModel<Nullable<Guid>> UpdatedBy { get; set; }     
        [DataMember]
        public DateTime UpdatedOn { get; set; }      
        [DataMember]
        public string UserDefinedResourceId { get; set; }
    }
}
