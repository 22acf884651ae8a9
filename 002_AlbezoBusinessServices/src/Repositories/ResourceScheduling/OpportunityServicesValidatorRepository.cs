namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models.ResourceScheduling;
    using Dapper;

    /// <summary>
    /// Provides methods for querying opportunity services for project roles that require calendars.
    /// </summary>
    public class OpportunityServicesValidatorRepository : IOpportunityServicesValidatorRepository
    {
        #region Constants
        // ReSharper disable StringLiteralTypo
        private const string GetQuery =
            @"SELECT ID Id, 
        Item_Name_Id EntityId, 
        Item_PlannedStart PlannedStart,
        Item_PlannedFinish PlannedFinish,
        ISNULL(tt.MinimumFPDate, Item_PlannedStart) MinimumFPDate, 
        ISNULL(tt.MaximumFPDate, Item_PlannedFinish) MaximumFPDate,
        CAST(CASE WHEN MinimumFPDate IS NULL THEN 0 ELSE 1 END AS BIT) HasFiscalPeriods
FROM    [~ResourceDemandItems] rd WITH (NOLOCK)
INNER JOIN Opportunity o WITH (NOLOCK) ON rd.Entity_Name_Id = o.OpportunityId
CROSS APPLY (SELECT MIN(fp.StartDate) AS MinimumFPDate, MAX(fp.EndDate) AS MaximumFPDate
	         FROM   FiscalPeriod fp WITH (NOLOCK)
	         WHERE  o.FPBillingOfficeId = fp.BillingOfficeId
                AND fp.Deleted = 0x00) tt
WHERE   rd.UserAction IN ('U', 'I') AND rd.SystemAction <> 'D';";

        // ReSharper restore StringLiteralTypo
        #endregion

        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Initialises an instance of <see cref="OpportunityServicesValidatorRepository"/>.
        /// </summary>
        /// <param name="connectionProvider">Provides connections to the database.</param>
        public OpportunityServicesValidatorRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            this._connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Gets all opportunity services (queued to be validated) that require a calendar.
        /// </summary>
        /// <param name="executionContext">Context of the resource executing the method.</param>
        /// <returns>A collection of opportunity services that require a calendar.</returns>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="executionContext"/> is <c>null</c>.
        /// </exception>
        /// <exception cref="ArgumentOutOfRangeException">
        /// <see cref="IExecutionContext.ResourceId"/> is empty.
        /// </exception>
        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // The resource id is used to resolve the queue table names, so an empty id is refused
            // before any database work.
            if (executionContext.ResourceId == Guid.Empty) throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));

            using (this._connectionProvider.CreateTransactionScope())
            using (var connection = this._connectionProvider.GetConnection())
            {
                // Fiscal-period bounds fall back to the item's own planned dates when the billing
                // office has no fiscal periods that are not deleted. HasFiscalPeriods tests the
                // aggregate column, which stays null when no periods match, so it reports whether
                // the bounds are real or the fallback. For example, with no periods and a plan
                // from 1 March to 30 April, the bounds are also 1 March and 30 April and the flag
                // is false. The direct casts throw if PlannedStart or PlannedFinish comes back
                // null, because the fallback would then be null too. CROSS APPLY always yields one
                // aggregate row, so items are never dropped for lacking fiscal periods. Items
                // whose SystemAction is 'D' are excluded.
                return connection.Query(GetQuery.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.Resource, true))
                                 .Select(
                                     x => new ResourceDemandModel
                                          {
                                              Id = x.Id, 
                                              EntityId = x.EntityId, 
                                              Attributes =
                                              {
                                                  { "PlannedStart", (DateTime)x.PlannedStart }, 
                                                  { "PlannedFinish", (DateTime)x.PlannedFinish }, 
                                                  { "MinimumFPDate", (DateTime)x.MinimumFPDate }, 
                                                  { "MaximumFPDate", (DateTime)x.MaximumFPDate }, 
                                                  { "HasFiscalPeriods", (bool)x.HasFiscalPeriods }
                                              }
                                          })
                                 .ToList();
            }
        }
    }
}
