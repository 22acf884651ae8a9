namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    using System;
    using System.Collections.Generic;

    using Albezo.CommonServices;
    using Albezo.BusinessServices.ConfigurableFields.DataController;
    using Albezo.BusinessServices.WebEntities.ConfigurableFields;

    /// <summary>
    /// Resolves which configurable fields apply to an entity for a resource.
    /// </summary>
    public interface IFieldOptionsRepository
    {
        /// <summary>
        /// Gets all of the data for the configurable fields.
        /// </summary>
        /// <param name="resourceId">The connected resource.</param>
        /// <param name="entityType">The type of entity the fields information relates to.</param>
        /// <returns>Data for the configurable fields.</returns>
        FieldOptions Get(Guid resourceId, UDFEntity entityType);

        /// <summary>
        /// Determines the configurable fields for an entity, taking into account any potential client side changes.
        /// </summary>
        /// <remarks>When the customer changes the sales, contract and project type, we need to rerun the rules to determine what fields will get displayed.</remarks>
        /// <param name="resourceId">The connected resource.</param>
        /// <param name="entityType">The type of entity to retrieve configured fields for.</param>
        /// <param name="clientChanges">Information about any changes from users.</param>
        /// <param name="fieldOptionsRepository">An optional object for easier testing</param>
        /// <returns>The intersection of the fields</returns>
        FieldOptions IntersectEntityFieldOptions(
            Guid resourceId,
            UDFEntity entityType,
            IEnumerable<FieldChange> clientChanges,
            IFieldOptionsRepository fieldOptionsRepository = null);
    }
}
