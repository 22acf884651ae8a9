/*
 * Groups four nullable Guid identity fields for work code, work code category, work location and
 * work location group, each with get and set.
 */
using System;

using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Shared
{
    public interface IWorkLocCode
    {
        IdentityField<Guid?> WorkcodeCategoryId { get; set; }

        IdentityField<Guid?> WorkCodeId { get; set; }

        IdentityField<Guid?> WorkLocationGroupId { get; set; }

        IdentityField<Guid?> WorkLocationId { get; set; }
    }
}
