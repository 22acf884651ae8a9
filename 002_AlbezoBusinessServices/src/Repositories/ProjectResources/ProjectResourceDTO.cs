/*
 * Holds one row of the project-resource query as Dapper maps it: day conversion, request-exemption
 * flag and Unassigned flag.
 */
using System;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Repositories.ProjectResources
{
    public class ProjectResourceDTO : CPIdentityField<Guid>
    {
        public decimal ConversionToDay { get; set; }

        public bool ExemptFromResourceRequest { get; set; }

        public bool Unassigned { get; set; }
    }
}
