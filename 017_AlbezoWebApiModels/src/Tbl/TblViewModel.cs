/*
 * Pairs a saved view identity with the entity type the view applies to.
 */
using Albezo.CommonServices;
using System;
namespace Albezo.WebApi.Models.Tbl
{
    public class TblViewModel
    {
        public IdentityModel<Guid> View { get; set; }
        public AlbezoEntity Entity { get; set; }
    }
}
