/*
 * Extends the Guid-keyed identity model with three DataMember-marked members: a day-conversion
 * decimal and two flags for request exemption and unassignment.
 */
using System;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.ProjectResources
{
  public class ProjectResourceModel : IdentityModel<Guid>
  {
    [DataMember]
    public Decimal ConvToDay { get; set; }

    [DataMember]
    public Boolean ExemptFromResourceRequest { get; set; }

    [DataMember]
    public Boolean Unassigned { get; set; }
  }
}
