/*
 * Supplies query strings: three fixed ones as properties, and an insert query that depends on a
 * DemandTypeCriteriaModel and a WorkgroupSettingsModel.
 */
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public interface IDemandQuery
    {
        string EditAclQuery { get; }

        string GetInsertQuery(DemandTypeCriteriaModel criteria, WorkgroupSettingsModel workgroupSettings);

        string ResourceRequestStatusFilterQuery { get; }

        string ViewAclQuery { get; }
    }
}
