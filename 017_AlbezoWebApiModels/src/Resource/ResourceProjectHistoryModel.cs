/*
 * Describes one project a resource has worked on. It joins billing, customer, classification and
 * status references with the last activity time and the project value.
 */
using System;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Resource
{    
    [DataContract]
    public class ResourceProjectHistoryModel : BaseModel
    {               
        [DataMember]
        public bool Billable { get; set; }               
        /// <summary>
        /// Billing role, function, industry type and project type wrap nullable Guids and may be
        /// empty, while Customer and Project need a non-nullable Guid.
        /// </summary>
        [DataMember]
        public IdentityModel<Nullable<Guid>> BillingRole { get; set; }               
        [DataMember]
        public IdentityModel<string> Currency { get; set; }
        [DataMember]
        public IdentityModel<Guid> Customer { get; set; }       
        [DataMember]
        public IdentityModel<Nullable<Guid>> Function { get; set; }       
        [DataMember]
        public IdentityModel<Nullable<Guid>> IndustryType { get; set; }       
        [DataMember]
        public DateTime LastActivity { get; set; }        
        [DataMember]
        public IdentityModel<Guid> Project { get; set; }              
        [DataMember]
        public IdentityModel<string> ProjectStatus { get; set; }        
        [DataMember]
        public IdentityModel<Nullable<Guid>> ProjectType { get; set; }        
        /// <summary>
        /// ProjectValue has no currency of its own; the Currency reference carries it.
        /// </summary>
        [DataMember]
        public decimal ProjectValue { get; set; }
    }
}
