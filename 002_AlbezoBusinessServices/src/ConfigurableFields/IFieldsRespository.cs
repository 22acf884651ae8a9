/*
 * Declares a repository that returns an entity's field structure for a billing office and loads
 * values for many initializers at once, keyed by Guid.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.BusinessServices.ConfigurableFields;

namespace Albezo.BusinessServices.ConfigurableFields
{
    public interface IFieldsRespository
    {
        DataTable GetFieldStructure(Albezo.CommonServices.UDFEntity entity, Guid billingOfficeId);
        Dictionary<Guid, FieldValueCollection> GetValues(IReadOnlyCollection<UDFDataAccessInitializer> initializers);
    }
}
