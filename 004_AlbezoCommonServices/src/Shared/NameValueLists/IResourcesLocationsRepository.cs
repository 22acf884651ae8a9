/*
 * Declares reading resource locations as Guid identity models.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public interface IResourcesLocationsRepository
    {
        IEnumerable<IdentityModel<Guid>> Get();
    }
}
