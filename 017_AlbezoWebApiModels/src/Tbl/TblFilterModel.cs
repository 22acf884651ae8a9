/*
 * Pairs a saved filter identity with the entity type the filter applies to.
 */
using Albezo.CommonServices;
using System;
namespace Albezo.WebApi.Models.Tbl
{
    public class TblFilterModel
    {
        public IdentityModel<Guid> Filter { get; set; }
        public AlbezoEntity Entity { get; set; }
    }
}
