/*
 * Declares a clone operation taking a map from each identifier to a sequence of identifiers, plus
 * a resource identifier.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    public interface IConfigurableFieldsRepository
    {
        void Clone(IDictionary<Guid, IEnumerable<Guid>> map, Guid resourceId);
    }
}
