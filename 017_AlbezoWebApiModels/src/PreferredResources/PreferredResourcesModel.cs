using System;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.PreferredResources
{
    /// <summary>
    /// Represents a preferred resource
    /// </summary>
    public class PreferredResourceModel : IdentityModel<Guid>
    {
        /// <summary>
        /// Gets or sets the Conv To Day, this should be read only. It mainly could carry in metrics returned from prefecthing a preferred resource lookup url.
        /// </summary>
        [DataMember]
        public decimal ConvToDay { get; set; }
    }

    /// <summary>
    /// Represents preferred resources
    /// </summary>
    public class PreferredResourcesModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PreferredResourcesModel" /> class
        /// </summary>
        public PreferredResourcesModel()
        {
            // The collections are created here because their setters are private, so callers can
            // only add to these lists and never replace them. Without this, AssociatedWorkgroups,
            // Groups and Resources would be null on a new instance and any Add would throw.
            AssociatedWorkgroups = new System.Collections.Generic.List<AssociatedWorkgroupModel>();
            Groups = new System.Collections.Generic.List<PersonalGroupModel>();
            Resources = new System.Collections.Generic.List<PreferredResourceModel>();
        }

        /// <summary>
        /// Gets associated work groups
        /// </summary>
        public System.Collections.Generic.IList<AssociatedWorkgroupModel> AssociatedWorkgroups { get; private set; }

        /// <summary>
        /// Gets personal groups
        /// </summary>
        public System.Collections.Generic.IList<PersonalGroupModel> Groups { get; private set; }

        /// <summary>
        /// Gets or sets the resource identifier
        /// </summary>
        public Guid ResourceId { get; set; }

        /// <summary>
        /// Gets resources
        /// </summary>
        public System.Collections.Generic.IList<PreferredResourceModel> Resources { get; private set; }
    }
}
