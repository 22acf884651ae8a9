/*
 * Serves the SQL for one demand kind by looking up that kind's IDemandQuery in a dictionary keyed
 * by DemandType and returning its text. The two ACL getters return an empty string in place of a
 * query when the workgroup settings do not require the matching access check.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public class DemandQueryProvider : IDemandQueryProvider
    {
        #region Fields

        /// <summary>
        /// Holds one query object per kind. Asking for a kind that is missing makes the indexer
        /// throw KeyNotFoundException, except in an ACL getter whose check is switched off.
        /// </summary>
        readonly IDictionary<DemandType, IDemandQuery> _demandQueries;

        private readonly WorkgroupSettingsModel _workgroupSettings;

        #endregion

        #region Constructors and Destructors

        public DemandQueryProvider(DemandQueryProviderArgs args)
        {
            args.ArgumentIsNotNull("args");
            args.DemandQueries.ArgumentIsNotNull("DemandQueries");
            args.WorkgroupSettings.ArgumentIsNotNull("WorkgroupSettings");

            _demandQueries = args.DemandQueries;
            _workgroupSettings = args.WorkgroupSettings;
        }

        #endregion

        #region Public Methods and Operators

        public string GetEditAclQuery(DemandTypeCriteriaModel criteria)
        {
            criteria.ArgumentIsNotNull("criteria");

            if (!_workgroupSettings.EditAccessRequired)
            {
                return string.Empty;
            }

            return _demandQueries[criteria.DemandType].EditAclQuery;
        }

        public string GetInsertQuery(DemandTypeCriteriaModel criteria)
        {
            criteria.ArgumentIsNotNull("criteria");

            // The provider's workgroup settings are passed through so that the insert can set its
            // edit-access literal.
            return _demandQueries[criteria.DemandType].GetInsertQuery(criteria, _workgroupSettings);
        }

        public string GetResourceRequestStatusFilterQuery(DemandTypeCriteriaModel criteria)
        {
            criteria.ArgumentIsNotNull("criteria");

            return _demandQueries[criteria.DemandType].ResourceRequestStatusFilterQuery;
        }

        public string GetViewAclQuery(DemandTypeCriteriaModel criteria)
        {
            criteria.ArgumentIsNotNull("criteria");

            if (!_workgroupSettings.ViewAccessRequired)
            {
                return string.Empty;
            }

            return _demandQueries[criteria.DemandType].ViewAclQuery;
        }

        #endregion
    }
}
