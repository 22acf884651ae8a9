/*
 * Reads and saves a resource's scheduling worksheet defaults. Get runs a single query that returns
 * the stored RMVDefaults row for the resource, or a row built from constants when none is stored.
 * Either way the row also carries a flag from the resource's worksheet settings XML, today's date,
 * the plan unit setting and the server's day conversion factor. Update merges the view and
 * criteria into RMVDefaults keyed by ResourceId, then calls Get so the caller receives the derived
 * values as well as the saved ones.
 */
using System;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
	/// <summary>
	/// DemandDefaultsRepository
	/// </summary>
	public class DemandDefaultsRepository : IDemandDefaultsRepository
	{
		/// <summary>
		/// GetQuery
		/// </summary>
		private const string GetQuery = @"
SET NOCOUNT ON;
DECLARE @DefaultViewId UNIQUEIDENTIFIER= 'F46B6EF2-7331-488F-81EC-9A59ADE71090';
DECLARE @DefaultCriteriaId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000';
DECLARE @ShowAssignedResource BIT= 0x01;
DECLARE @STRXML XML;
DECLARE @ConversionToDay NUMERIC(5, 3)=
(
    SELECT CASE
               WHEN ConversionToDay = 0
               THEN 8
               ELSE ConversionToDay
           END
    FROM ServerSettings WITH(NOLOCK)
);
SELECT @STRXML = XMLStr
FROM Cookies WITH(NOLOCK)
WHERE ObjId = 'ResourceSchedulingWorksheetSettings'
      AND ObjId2 = ''
      AND Rid = @ResourceId;
SELECT @ShowAssignedResource = ISNULL(c.value('@showassignedresource', 'bit'), 0x01)
FROM @STRXML.nodes('/root') AS X(c);
SELECT d.ResourceId, 
       d.ViewId, 
       d.FilterId CriteriaId, 
       dbo.F_DROPTIME(GETDATE()) OffsetDate, 
       REPLACE(dbo.F_GetEntityUnitUsedByResource(@ResourceId, 'RMV'), 'F', 'H') PlanInDaysSetting, 
       @ShowAssignedResource ShowAssignedResource, 
       @ConversionToDay ConversionToDay
FROM RMVDefaults d WITH(NOLOCK)
WHERE d.ResourceId = @ResourceId
UNION ALL
SELECT @ResourceId, 
       @DefaultViewId, 
       @DefaultCriteriaId, 
       dbo.F_DROPTIME(GETDATE()) OffSetDate, 
       REPLACE(dbo.F_GetEntityUnitUsedByResource(@ResourceId, 'RMV'), 'F', 'H') PlanInDaysSetting, 
       @ShowAssignedResource ShowAssignedResource, 
       @ConversionToDay ConversionToDay
WHERE NOT EXISTS
(
    SELECT ResourceId
    FROM RMVDefaults d WITH(NOLOCK)
    WHERE d.ResourceId = @ResourceId
);
SET NOCOUNT OFF;
";

		/// <summary>
		/// UpdateQuery
		/// </summary>
		private const string UpdateQuery = @"
SET NOCOUNT ON;

MERGE RMVDefaults AS target
USING
(
    SELECT @ResourceId ResourceId,
           @ViewId ViewId,
           @CriteriaId CriteriaId
) AS source
ON(target.ResourceId = source.ResourceId)
    WHEN MATCHED
    THEN UPDATE SET
                    ViewId = source.ViewId,
                    FilterId = source.CriteriaId
    WHEN NOT MATCHED
    THEN
      INSERT(ResourceId,
             ViewId,
             FilterId)
      VALUES
(source.ResourceId,
 source.ViewId,
 source.CriteriaId
);

SET NOCOUNT OFF;
";

		/// <summary>
		/// Supplies connections and transaction scopes for both queries; it is checked for null in
		/// the constructor, so the methods never test it again.
		/// </summary>
		private readonly IConnectionProvider _connectionProvider;

		/// <summary>
		/// Initializes a new instance of the <see cref="DemandDefaultsRepository" /> class.
		/// </summary>
		/// <param name="connectionProvider">The connection provider.</param>
		public DemandDefaultsRepository(IConnectionProvider connectionProvider)
		{
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			_connectionProvider = connectionProvider;
		}

		/// <summary>
		/// Gets the specified resource identifier.
		/// </summary>
		/// <param name="resourceId">The resource identifier.</param>
		/// <returns>Demand defaults</returns>
		public DemandDefaultsModel Get(Guid resourceId)
		{
			// ResourceId is set before the query runs, so the returned model carries the requested
			// id even when no row comes back.
			var retVal = new DemandDefaultsModel
			{
				ResourceId = resourceId
			};
			// The read runs with any ambient transaction suppressed, so it does not enlist in a
			// caller's transaction scope.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
			{
				using (var connection = _connectionProvider.GetConnection())
				{
					// SingleOrDefault expects at most one row. The UNION ALL with NOT EXISTS
					// yields either the stored row or the constant fallback row, so an unknown
					// resource still gets values.
					var queryResult = connection.Query(GetQuery, new { ResourceId = resourceId }).SingleOrDefault();
					if (queryResult != null)
					{
						retVal.ViewId = queryResult.ViewId;
						retVal.CriteriaId = queryResult.CriteriaId;
						// Only the first character of the unit string is kept. The query already
						// replaced 'F' with 'H', so a unit of 'F' arrives here as 'H'.
						retVal.PlanInDaysSetting = queryResult.PlanInDaysSetting.ToString()[0];
						retVal.OffsetDate = queryResult.OffsetDate;
						retVal.ShowAssignedResource = queryResult.ShowAssignedResource;
						// When the server setting is 0, the query substitutes 8, so a zero
						// conversion factor never reaches the model.
						retVal.ConversionToDay = queryResult.ConversionToDay;
					}
				}
			}
			return retVal;
		}

		/// <summary>
		/// Saves the demand defaults
		/// </summary>
		/// <param name="demandDefaultsModel">Demand defaults</param>
		/// <returns>Saved demand defaults</returns>
		public DemandDefaultsModel Update(DemandDefaultsModel demandDefaultsModel)
		{
			demandDefaultsModel.ArgumentIsNotNull(nameof(demandDefaultsModel));
			using (var connection = _connectionProvider.GetConnection())
			{
				// Dapper binds ResourceId, ViewId and CriteriaId from the model's properties.
				// CriteriaId is written to the FilterId column. Unlike Get, no suppressing scope
				// is created here.
				connection.Execute(UpdateQuery, demandDefaultsModel);
			}
			// Re-reading through Get returns the merged values together with the computed fields
			// that Update never writes.
			return Get(demandDefaultsModel.ResourceId);
		}
	}
}
