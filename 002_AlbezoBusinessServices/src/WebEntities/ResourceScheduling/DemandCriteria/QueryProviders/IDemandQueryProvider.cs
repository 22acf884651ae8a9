/*
 * Builds the same four kinds of query string as IDemandQuery, but each one from a
 * DemandTypeCriteriaModel, and the insert query needs no workgroup settings.
 */
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public interface IDemandQueryProvider
    {
        string GetEditAclQuery(DemandTypeCriteriaModel criteria);

        string GetInsertQuery(DemandTypeCriteriaModel criteria);

        string GetResourceRequestStatusFilterQuery(DemandTypeCriteriaModel criteria);

        string GetViewAclQuery(DemandTypeCriteriaModel criteria);
    }
}
