/*
 * Reads budgets, their revisions and contingency requests with Dapper by running multi-result SQL
 * batches and mapping each result set onto a DTO in order. GetAsync picks one of two batch
 * templates and fills their {n} placeholders with the fragment constants according to the filter
 * flags. GetContingenciesAsync runs a fixed batch. Each batch returns the parent row first and
 * emits child result sets only when that select found rows, so both methods read children only
 * after finding a non-null parent. Every query runs on a connection from the injected provider,
 * inside a scope that suppresses any ambient transaction.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Budget
{
    public class BudgetRepository : IBudgetRepository
    {
        private const string RetrievalQuery = @"
DECLARE @CostRateToUse BIT

SELECT
	@CostRateToUse = bo.CostRateToUse
FROM
	BillingOffice bo WITH(NOLOCK)
	INNER JOIN Engagement e WITH(NOLOCK) ON e.BillingOfficeId = bo.BillingOfficeId
    {0}
WHERE
	{1}

SELECT
    b.BudgetId, 
    b.BudgetName as Name, 
    b.Currency,
    b.CreatedOn,
    b.CreatedBy as CreatedById,
    resCreated.Name as CreatedByName,
    b.UpdatedOn,
    b.UpdatedBy as UpdatedById,
    resUpdated.Name as UpdatedByName
FROM
    Budget b WITH(NOLOCK) 
    INNER JOIN Resources resCreated WITH(NOLOCK) ON resCreated.ResourceId = b.CreatedBy
    LEFT JOIN Resources resUpdated WITH(NOLOCK) ON resUpdated.ResourceId = b.UpdatedBy
WHERE
    b.Deleted = 0x00
    AND dbo.F_AccessCheckBudget(@LoggedInUserId, b.budgetId, 0x00) = 0x01
    {2}

IF(@@ROWCOUNT > 0)
BEGIN
    SELECT
        rh.RevisionId,
	    rh.RevisionName as Name,
	    rh.RevisionNum,
        rh.RevisionTypeId as TypeId,
        rt.Description as TypeDescription,
        rh.Commited as Committed,
	    rh.TotalDeliverableAmt + rh.TotalServiceExtBillingAmt + rh.TotalExpenseExtBillingAmt + rh.TotalProductExtBillingAmt as BillingAmount,
	    CASE @CostRateToUse WHEN 0x0 THEN rh.TotalServiceExtCost ELSE rh.TotalServiceExtResCost END + rh.TotalExpenseExtCost + rh.TotalProductExtCost + rh.Contingency as CostAmount,
	    (rh.TotalDeliverableAmt + rh.TotalServiceExtBillingAmt + rh.TotalExpenseExtBillingAmt + rh.TotalProductExtBillingAmt) - (CASE @CostRateToUse WHEN 0x0 THEN rh.TotalServiceExtCost ELSE rh.TotalServiceExtResCost END + rh.TotalExpenseExtCost + rh.TotalProductExtCost + rh.Contingency) as Margin,
	    CASE WHEN rh.TotalDeliverableAmt + rh.TotalServiceExtBillingAmt + rh.TotalExpenseExtBillingAmt + rh.TotalProductExtBillingAmt = 0 THEN
            0
        ELSE
            (
                (rh.TotalDeliverableAmt + rh.TotalServiceExtBillingAmt + rh.TotalExpenseExtBillingAmt + rh.TotalProductExtBillingAmt) - 
                (CASE @CostRateToUse WHEN 0x0 THEN rh.TotalServiceExtCost ELSE rh.TotalServiceExtResCost END + rh.TotalExpenseExtCost + rh.TotalProductExtCost + rh.Contingency)
            ) /
            (rh.TotalDeliverableAmt + rh.TotalServiceExtBillingAmt + rh.TotalExpenseExtBillingAmt + rh.TotalProductExtBillingAmt) *
            100
        END as MarginPercent,
        rh.CreatedOn,
        rh.CreatedBy as CreatedById,
        resCreated.Name as CreatedByName,
        rh.UpdatedOn,
        rh.UpdatedBy as UpdatedById,
        resUpdated.Name as UpdatedByName
    FROM
	    Budget b WITH(NOLOCK)
	    INNER JOIN RevisionHistory rh WITH(NOLOCK) on rh.BudgetId = b.BudgetId
        LEFT JOIN RevisionType rt WITH(NOLOCK) on rt.Code = rh.RevisionTypeId
        INNER JOIN Resources resCreated WITH(NOLOCK) ON resCreated.ResourceId = rh.CreatedBy
        LEFT JOIN Resources resUpdated WITH(NOLOCK) ON resUpdated.ResourceId = rh.UpdatedBy
    WHERE
	    b.Deleted = 0x00
        {2}
        {3}
        {4}
    ORDER BY rh.RevisionNum DESC
END";

        private const string RetrievalQueryBudgetModel = @"
SELECT
    b.BudgetId, 
    b.BudgetName as [Name], 
    b.Currency,
    ISNULL(cd.[Description],'') as CurrencyDescription,
    b.CreatedOn,
    b.CreatedBy as CreatedById,
    resCreated.Name as CreatedByName,
    b.UpdatedOn,
    b.UpdatedBy as UpdatedById,
    resUpdated.Name as UpdatedByName,
    b.CustomerId,
    c.Name CustomerName, 
    b.EngagementId,
    e.Name as EngagementName, 
    b.ProjectId,
    p.Name as ProjectName, 
    b.AvailableToAll,
    b.AllowEditToAll,
    b.LastRunDate,
    b.TotalDeliverableAmt,
    b.TotalServiceExtCost,
    b.TotalServiceExtBillingAmt,
    b.TotalExpenseExtCost,
    b.TotalExpenseExtBillingAmt,
    b.TotalProductExtCost,
    b.TotalProductExtBillingAmt,
    e.BillingOfficeId,
    bo.Description as BillOffice, 
    b.BillingType,
    bt.Description as BillingTypeName,
    E.BillingCurrency, 
    E.ExpenseBillingPercentage,
    b.LastRevisionId,
    b.LastFrozenRevisionId,
    b.Contingency,
    ba.ScheduledJob,
    ba.ExcludeActuals,
    ba.MovePast,
    ISNULL(bo.RecognizeRevenue, CAST(0 AS BIT)) AS RecognizeRevenue
FROM
    Budget b WITH(NOLOCK)
    INNER JOIN Customer c WITH (NOLOCK) ON b.CustomerId = c.CustomerId	
    INNER JOIN Engagement e WITH (NOLOCK) ON b.EngagementId = e.EngagementId
    INNER JOIN BudgetActuals ba WITH (NOLOCK) ON ba.BudgetId = b.BudgetId
    INNER JOIN Resources resCreated WITH (NOLOCK) ON resCreated.ResourceId = b.CreatedBy
    LEFT JOIN Resources resUpdated WITH (NOLOCK) ON resUpdated.ResourceId = b.UpdatedBy
    LEFT JOIN Project p WITH (NOLOCK) ON b.ProjectId = p.ProjectId
    LEFT JOIN BillingOffice bo WITH (NOLOCK) ON e.BillingOfficeId = bo.BillingOfficeId
    LEFT JOIN CurrencyDescription cd WITH (NOLOCK) ON cd.Code = b.Currency
    LEFT JOIN BillingType bt WITH (NOLOCK) ON bt.Code = b.BillingType
WHERE
    b.Deleted = 0x00
    AND dbo.F_AccessCheckBudget(@LoggedInUserId, b.budgetId, 0x00) = 0x01
    AND b.BudgetId = @BudgetId

IF(@@ROWCOUNT > 0)
BEGIN
    SELECT
        rh.RevisionId,
	   rh.RevisionName as Name,
	   rh.RevisionNum,
        rh.RevisionTypeId as TypeId,
        rt.Description as TypeDescription,
        rh.Commited as Committed,
        rh.CreatedOn,
        rh.CreatedBy as CreatedById,
        resCreated.Name as CreatedByName,
        rh.UpdatedOn,
        rh.UpdatedBy as UpdatedById,
        resUpdated.Name as UpdatedByName,
        rh.ExchangeRateDateType,
        rh.ExchangeRateDate,
        rh.ActualsExchangeRateDateType,
        rh.ActualsExchangeRateDate,
        rh.FPBillingOfficeId,
        bo.Description as FPBillingOfficeName,
        rh.Comments as RevisionDescription,
        ft.RROn, 
	   ft.RRDel, 
	   ft.RRChg, 
	   ft.RRExpChg, 
	   ft.RRTimeChg, 
	   ft.TotalTandERevenue as RRMaxTandE, 
	   ft.BudgetLM as RRLM, 
	   ft.BudgetRRAF as RRAF, 
	   ft.UseRevRecRules, 
	   ft.NewRevision as IsNewRevision, 
	   ft.AllowUpdate, 
	   ft.AllowRRAFUpdate, 
	   ft.RecognizedAmount,
        rh.Contingency
    FROM
	   Budget b WITH(NOLOCK)
	   INNER JOIN RevisionHistory rh WITH (NOLOCK) on rh.BudgetId = b.BudgetId
        LEFT JOIN RevisionType rt WITH (NOLOCK) on rt.Code = rh.RevisionTypeId
        INNER JOIN Resources resCreated WITH (NOLOCK) ON resCreated.ResourceId = rh.CreatedBy
        LEFT JOIN Resources resUpdated WITH(NOLOCK) ON resUpdated.ResourceId = rh.UpdatedBy
        LEFT JOIN BillingOffice bo WITH (NOLOCK) ON bo.BillingOfficeId = rh.FPBillingOfficeId
        CROSS APPLY FT_BGT_GetRevenueInfo(rh.BudgetId, rh.RevisionId) ft
    WHERE
	   b.BudgetId = @BudgetId 
        AND b.Deleted = 0x00
        {0}
    ORDER BY rh.RevisionNum DESC

    SELECT 
        ba.CustomerId,
        ba.BudgetId,
        ba.ResourceId,
        r.Name, 
        ba.AllowEditTo, 
        ba.AllowViewTo
	FROM BudgetAvailableTo ba WITH (NOLOCK) 
	INNER JOIN Resources r WITH (NOLOCK) ON ba.ResourceId = r.ResourceId
	WHERE ba.BudgetId = @BudgetId
	ORDER BY r.Name

    SELECT     
        b.BudgetId, 
        b.BudgetName as [Name],
        ba.ResourceId,
        r.Name as ResourceName,
        ba.LockedBy,
        lockedby.Name as LockedByName,
        ba.ScheduledJob as ReplacePast,
        ba.ExcludeActuals,
        ba.MovePast
    FROM 
        Budget b WITH (NOLOCK)
        INNER JOIN BudgetActuals ba WITH (NOLOCK) ON ba.BudgetId = b.BudgetId
        LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId = ba.ResourceId
        LEFT JOIN Resources lockedby WITH (NOLOCK) ON lockedby.ResourceId = ba.LockedBy
    WHERE
        b.BudgetId = @BudgetId
END";

        /// <summary>
        /// Used only as {0} of the budget-model template; the list template has no revision-id
        /// filter.
        /// </summary>
        private const string RetrievalQueryByRevision = @"AND rh.RevisionId = @RevisionId ";

        /// <summary>
        /// Fixed batch for one revision. The header row passes the same budget access check as the
        /// other queries, and the request set follows only when the header returned a row. Requests
        /// with status CAN, CLO or REJ are left out.
        /// </summary>
        private const string RetrievalQueryContingencies = @"
SELECT 
	b.BudgetId,
	b.BudgetName,
	rh.RevisionId,
	rh.RevisionName,
	rh.Contingency
FROM
	RevisionHistory rh WITH(NOLOCK) 
	INNER JOIN Budget b WITH(NOLOCK) ON b.BudgetId = rh.BudgetId AND b.Deleted = 0x0
WHERE
	rh.RevisionId = @RevisionId
	AND dbo.F_AccessCheckBudget(@LoggedInUserId, rh.budgetId, 0x0) = 0x1

IF(@@ROWCOUNT > 0)
BEGIN
	SELECT
		bc.RequestId,
		bc.RequestNum,
		r.Description,
		rp.Description as Priority, 
		r.CreatedOn as CreatedOn,
		bc.Cost as CostAmount
	FROM
		BudgetContingency bc  WITH(NOLOCK)  
		INNER JOIN Request r  WITH(NOLOCK) ON bc.RequestId = r.RequestId AND r.RequestStatus NOT IN ('CAN', 'CLO', 'REJ')
		INNER JOIN RequestPriority rp  WITH(NOLOCK) ON r.RequestPriority = rp.Code
	WHERE
		bc.RevisionId = @RevisionId
END";

        private const string RetrievalQueryInnerCostToUse = @"INNER JOIN Project p WITH(NOLOCK) ON p.EngagementId = e.EngagementId";
        /// <summary>
        /// Most fragments start with AND because they follow existing conditions. The two CostToUse
        /// WHERE fragments have no AND because each forms the whole WHERE clause of the cost-rate
        /// lookup.
        /// </summary>
        private const string RetrievalQueryWhereEngagement = @"AND b.EngagementId = @EngagementId AND b.ProjectId IS NULL ";
        private const string RetrievalQueryWhereEngagementCostToUse = @"e.EngagementId = @EngagementId ";
        private const string RetrievalQueryWhereFrozen = @"AND rh.Commited = 0x01 ";
        private const string RetrievalQueryWhereProject = @"AND b.ProjectId = @ProjectId ";
        private const string RetrievalQueryWhereProjectCostToUse = @"p.ProjectId = @ProjectId ";
        private const string RetrievalQueryWhereRevisionType = @"AND rh.RevisionTypeId IN @RevisionTypes ";

        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// A null provider throws ArgumentNullException at construction, so later calls use the
        /// field without checks.
        /// </summary>
        public BudgetRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        /// <summary>
        /// Gets the specified budget and revisions asynchronously.
        /// </summary>
        /// <param name="executionContext">The execution context</param>
        /// <param name="filter">The filter selecting the budget and its revisions</param>
        /// <returns>The specified budget and revisions</returns>
        public async Task<BudgetDTO> GetAsync(IExecutionContext executionContext, BudgetFilter filter)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            filter.ArgumentIsNotNull(nameof(filter));

            // One anonymous object supplies the parameters for every template, although the list
            // template does not reference RevisionId or IncludeBudgetModel. LoggedInUserId comes
            // from the execution context and feeds F_AccessCheckBudget.
            var parameters = new
            {
                EngagementId = filter.ContractId,
                ProjectId = filter.ProjectId,
                RevisionTypes = filter.RevisionTypes,
                LoggedInUserId = executionContext.ResourceId,
                RevisionId = filter.RevisionId,
                BudgetId = filter.BudgetId,
                IncludeBudgetModel = filter.IncludeBudgetModel
            };

            string query;
            if (filter.IncludeBudgetModel)
            {
                query = string.Format(
                    RetrievalQueryBudgetModel,
                    filter.RevisionId.HasValue ? RetrievalQueryByRevision : string.Empty);
            }
            else
            {
                // Each placeholder is chosen by one filter flag. With a ProjectId, the lookup
                // joins Project, matches p.ProjectId and adds AND b.ProjectId = @ProjectId.
                // Without one, it matches the engagement and requires b.ProjectId IS NULL. The
                // frozen and revision-type filters add their clause or nothing.
                query = string.Format(
                    RetrievalQuery,
                    filter.ProjectId.HasValue ? RetrievalQueryInnerCostToUse : string.Empty,
                    filter.ProjectId.HasValue ? RetrievalQueryWhereProjectCostToUse : RetrievalQueryWhereEngagementCostToUse,
                    filter.ProjectId.HasValue ? RetrievalQueryWhereProject : RetrievalQueryWhereEngagement,
                    filter.OnlyFrozenRevisions ? RetrievalQueryWhereFrozen : string.Empty,
                    filter.RevisionTypes != null && filter.RevisionTypes.Any() ? RetrievalQueryWhereRevisionType : string.Empty);
            }


            // Suppress runs the reads outside any ambient transaction, and the async flow option
            // lets the scope follow the await. The scope is created first, so the connection is
            // obtained inside it.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            using (var results = await connection.QueryMultipleAsync(query, parameters))
            {
                // The first result set is the budget, and only its first row is kept. Null is
                // returned when no budget matched or the access check failed.
                var budget = results.Read<BudgetDTO>().ToList().FirstOrDefault();
                if (budget != null)
                {
                    // Child sets are read only for a found budget because the batch emits them
                    // only when the budget select returned rows. They must be read in the batch's
                    // order.
                    budget.Revisions = results.Read<BudgetRevisionDTO>().ToList();
                    if (filter.IncludeBudgetModel)
                    {
                        budget.AccessList = results.Read<BudgetAccessDTO>().ToList();
                        // Only the first actuals row is kept, and the value is null if the set is
                        // empty.
                        budget.BudgetActuals = results.Read<BudgetActualsDTO>().ToList().FirstOrDefault();
                    }
                }
                return budget;
            }
        }

        /// <summary>
        /// Returns null when the revision is not found, its budget is deleted or the access check
        /// fails. Otherwise it returns the header with its requests, apart from those with the
        /// excluded statuses.
        /// </summary>
        public async Task<BudgetContingencyDTO> GetContingenciesAsync(IExecutionContext executionContext, Guid revisionId)
        {
            // Unlike GetAsync, this checks only the context; revisionId goes to the query as
            // given.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            var parameters = new
            {
                LoggedInUserId = executionContext.ResourceId,
                RevisionId = revisionId
            };

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            using (var results = await connection.QueryMultipleAsync(RetrievalQueryContingencies, parameters))
            {
                var budget = results.Read<BudgetContingencyDTO>().ToList().FirstOrDefault();
                if (budget != null)
                {
                    budget.Requests = results.Read<BudgetContingencyRequestDTO>().ToList();
                }
                return budget;
            }
        }
    }
}
