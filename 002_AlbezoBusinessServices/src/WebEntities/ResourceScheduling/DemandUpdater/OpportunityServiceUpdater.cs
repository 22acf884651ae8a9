/*
 * Writes pending opportunity-service demand changes from the resource scheduling work tables into
 * the opportunity service, per-period and daily distribution tables, and returns the ids of the
 * updated services. Save checks the execution context and stores it. SaveOpportunityService then
 * appends each SQL fragment constant to a shared list in a fixed order, joins the list into one
 * batch, passes it through ParseQueryForTempDb with the caller's ResourceId, and runs it through
 * Dapper on one connection. Because every fragment runs in the same batch, variables and table
 * variables declared by earlier fragments stay visible to later ones. Rows are picked by
 * EntityType 'OPP' and their user and system action codes. Only the last fragment returns rows,
 * and those rows become DemandChange entries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    /// <summary>
    /// Implements IDemandUpdater for opportunity services. Each instance keeps the context and the
    /// statement list of the Save call in progress in its fields.
    /// </summary>
    public class OpportunityServiceUpdater : IDemandUpdater
    {
        private const string GeneralSavingQuery = @"
DECLARE
@PNDUnit                CHAR(1) = 'H',
@PNDUnitDays            CHAR(1) = 'D',
@OpportunityServiceType VARCHAR(3) = 'OPP',
@UserActionInsert       VARCHAR(1) = 'I',
@UserActionUpdate       VARCHAR(1) = 'U',
@SystemActionDelete     VARCHAR(1) = 'D',
@Now                    DATETIME = GETDATE();

SELECT
    @PNDUnit = PNDUnit
    FROM [~RSWSettings] WITH (NOLOCK);
";
        private const string PrepareDataBeforeSaveQuery = @"
DECLARE @OpportunityFiscalPeriod TABLE
(
    OpportunityId       UNIQUEIDENTIFIER,
    FiscalYearId        UNIQUEIDENTIFIER,
    FiscalPeriodId      UNIQUEIDENTIFIER
);

INSERT INTO @OpportunityFiscalPeriod
(
    OpportunityId,
    FiscalYearId,
    FiscalPeriodId
)
SELECT
    i.Entity_Name_Id,
    fp.FiscalYearId,
    fp.FiscalPeriodId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
        ON i.Item_Name_Id = dd.EntityId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON i.Entity_Name_Id = o.OpportunityId
        AND o.Deleted = 0x0
    INNER JOIN FiscalPeriod fp WITH (NOLOCK)
        ON fp.Deleted = 0x0
        AND o.FPBillingOfficeId = fp.BillingOfficeId
        AND dd.DemandDate BETWEEN fp.StartDate AND fp.EndDate
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.UserAction IN (@UserActionInsert, @UserActionUpdate)
    GROUP BY
        i.Entity_Name_Id,
        fp.FiscalYearId,
        fp.FiscalPeriodId
UNION 
SELECT
    osfp.OpportunityId,
    osfp.FiscalYearId,
    osfp.FiscalPeriodId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN OpportunitySrvFiscalPeriods osfp WITH (NOLOCK)
        ON i.Item_Name_Id = osfp.OpportunityServiceId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON osfp.OpportunityId = o.OpportunityId
        AND o.Deleted = 0x0
    INNER JOIN FiscalPeriod fp WITH (NOLOCK)
        ON fp.Deleted = 0x0
        AND osfp.FiscalPeriodId = fp.FiscalPeriodId
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.UserAction = @UserActionUpdate
    GROUP BY
        osfp.OpportunityId,
        osfp.FiscalYearId,
        osfp.FiscalPeriodId;
";
        /// <summary>
        /// Returns one EntityId per item that is a user update, is not system-deleted, and still
        /// has a service row under a non-deleted opportunity. Inserted items are not returned. It
        /// runs after the deletes, and it is the only fragment whose rows Save reads.
        /// </summary>
        private const string GetUpdatedOpportunityServiceQuery = @"
SELECT
    i.Item_Name_Id AS EntityId
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN OpportunityServices os WITH (NOLOCK)
        ON i.Item_Name_Id = os.ServicesId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON o.OpportunityId = os.OpportunityId
        AND o.Deleted = 0x0
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction IN (@UserActionUpdate);
";
        /// <summary>
        /// Removes the OpportunityServices and IP_OppServiceSourceLink rows of items flagged with
        /// system action 'D' under user action 'U'. Their per-period rows are already gone at this
        /// point. SaveOpportunityServiceFiscalPeriodQuery deletes the period rows of each updated
        /// item in its opportunity's billing office, and it re-inserts only items that are not
        /// system-deleted.
        /// </summary>
        private const string DeleteOpportunityServiceQuery = @"
DELETE OpportunityServices
    FROM[~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN OpportunityServices os WITH (NOLOCK)
        ON  d.Item_Name_Id = os.ServicesId
    WHERE
        d.EntityType = @OpportunityServiceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE IP_OppServiceSourceLink
    FROM[~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN IP_OppServiceSourceLink os WITH (NOLOCK)
        ON  d.Item_Name_Id = os.OpportunityServiceId
    WHERE
        d.EntityType = @OpportunityServiceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
";
        /// <summary>
        /// Creates a service row for each item with user action 'I', keyed by Item_Name_Id. Rates,
        /// roles, costs and other settings are copied from the service named by
        /// OriginalItem_Name_Id, while the dates, resource, time and working days come from the
        /// item. FixedFee is set when the source service has a FixedFeeId. EstimatedTime is in
        /// hours for billing type H, MH, F or null, and in days otherwise. Example with
        /// ConversionToDay 8: under unit 'H', 16 planned hours store 16 for an hourly service and 2
        /// for a daily one. Under unit 'D', a planned 2 stores 16 and 2.
        /// </summary>
        private const string InsertOpportunityServiceQuery = @"
INSERT INTO OpportunityServices
(
    ServicesId,
    OpportunityId,
    CustomerId,
    FixedFee,
    Qty,
    BillingRoleId, 
    StandardBillingRate,
    NegotiatedBillingRate,
    StandardCostRate,
    NegotiatedCostRate,
    StartDate, 
    EndDate,
    EstimatedTime,
    Comments,
    CreatedOn,
    CreatedBy,
    FunctionId,
    ResourceId,
    Cost, 
    ServiceTotal,
    Capital,
    ResourceCostRate,
    RoleCostRate,
    BillingOfficeId,
    BOBillRate,
    BORoleCostRate, 
    BOResCostRate,
    BOBillCurr,
    Discount,
    ManualRecord,
    FixedFeeId,
    DailyAllocationChanged,
    ConversionToDay,
    WorkingDays,
    EstimatedTimeType,
    AutoUpdateRate
)
SELECT
    i.Item_Name_Id,
    os.OpportunityId,
    os.CustomerId,
    CASE
        WHEN os.FixedFeeId IS NULL
        THEN 0x0
        ELSE 0x1
    END AS FixedFee,
    os.Qty,
    os.BillingRoleId,
    os.StandardBillingRate,
    os.NegotiatedBillingRate,
    os.StandardCostRate,
    os.NegotiatedCostRate,
    i.Item_PlannedStart,
    i.Item_PlannedFinish,
    CASE
        WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
        THEN
            CASE
                WHEN @PNDUnit = @PNDUnitDays
                THEN i.Item_PlannedHours * i.ConversionToDay
                ELSE i.Item_PlannedHours
            END
        ELSE
            CASE
                WHEN @PNDUnit = @PNDUnitDays
                THEN i.Item_PlannedHours
                ELSE ROUND((i.Item_PlannedHours / i.ConversionToDay), 5)
            END
    END,
    os.Comments,
    @Now,
    @ResourceId,
    os.FunctionId,
    i.Resource_Name_Id,
    os.Cost,
    ROUND(
        (CASE
            WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
            THEN
                CASE
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN i.Item_PlannedHours * i.ConversionToDay
                    ELSE i.Item_PlannedHours
                END
            ELSE
                CASE 
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN i.Item_PlannedHours
                    ELSE ROUND((i.Item_PlannedHours / i.ConversionToDay), 5)
                END
        END * os.NegotiatedBillingRate), 5),
    os.Capital,
    os.ResourceCostRate,
    os.RoleCostRate,
    os.BillingOfficeId,
    os.BOBillRate,
    os.BORoleCostRate,
    os.BOResCostRate,
    os.BOBillCurr,
    os.Discount,
    os.ManualRecord,
    os.FixedFeeId,
    os.DailyAllocationChanged,
    i.ConversionToDay,
    i.Duration,
    CASE
        WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
        THEN 'H'
        ELSE 'D'
    END,
    os.AutoUpdateRate
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN OpportunityServices os WITH (NOLOCK)
        ON i.OriginalItem_Name_Id = os.ServicesId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON o.OpportunityId = os.OpportunityId
        AND o.Deleted = 0x0
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.UserAction IN (@UserActionInsert);
";
        private const string SaveOpportunityFiscalPeriodQuery = @"
DELETE OpportunityFiscalPeriods
    FROM @OpportunityFiscalPeriod o
    INNER JOIN OpportunityFiscalPeriods ofp WITH (NOLOCK)
        ON o.OpportunityId = ofp.OpportunityId
        AND o.FiscalYearId = ofp.FiscalYearId
        AND o.FiscalPeriodId = ofp.FiscalPeriodId;

WITH opportunityFiscalPeriod (OpportunityId, FiscalYearId, FiscalPeriodId, 
    SrvEstimatedTime, SrvAmount, SrvCost, SrvEstimatedHour, SrvEstimatedDay, SrvEstimatedFTE)
As
(
    SELECT
        ofp.OpportunityId,
        ofp.FiscalYearId,
        ofp.FiscalPeriodId,
	    SUM(osfp.EstimatedTime) AS SrvEstimatedTime, 
	    SUM(CASE WHEN os.FixedFee=0x0 THEN osfp.BillingAmount ELSE 0 END) AS SrvAmount,
	    SUM(osfp.CostAmount) AS SrvCost,
	    SUM(osfp.EstimatedHour) AS SrvEstimatedHour,
	    SUM(osfp.EstimatedDay) AS SrvEstimatedDay,
	    SUM(osfp.EstimatedFTE) AS SrvEstimatedFTE
        FROM @OpportunityFiscalPeriod ofp
        INNER JOIN OpportunityServices os WITH (NOLOCK)
            ON ofp.OpportunityId = os.OpportunityId
        INNER JOIN OpportunitySrvFiscalPeriods osfp WITH (NOLOCK)
            ON os.ServicesId = osfp.OpportunityServiceId
            AND ofp.FiscalPeriodId = osfp.FiscalPeriodId
        GROUP BY
            ofp.OpportunityId,
            ofp.FiscalYearId,
            ofp.FiscalPeriodId
)
INSERT INTO OpportunityFiscalPeriods
(
    OpportunityId,
    FiscalYearId,
    FiscalPeriodId,
    FFAmount,
    PrdQuantity,
    PrdAmount,
    PrdCost,
    ExpQuantity,
    ExpAmount,
    ExpCost,
    SrvEstimatedTime,
    SrvAmount,
    SrvCost,
    SrvEstimatedHour,
    SrvEstimatedDay,
    SrvEstimatedFTE
)
SELECT
    ofp.OpportunityId,
    ofp.FiscalYearId,
    ofp.FiscalPeriodId,
    0,
    0,
    0,
    0,
    0,
    0,
    0,
    ofp.SrvEstimatedTime,
    ofp.SrvAmount,
    ofp.SrvCost,
    ofp.SrvEstimatedHour,
    ofp.SrvEstimatedDay,
    ofp.SrvEstimatedFTE
    FROM opportunityFiscalPeriod ofp;
";
        private const string SaveOpportunityServiceDailyDistributionQuery = @"
DECLARE @Service TABLE
(
    EntityId    UNIQUEIDENTIFIER,
    Id          BIGINT DEFAULT 0
);

INSERT INTO @Service
(
    EntityId
)
SELECT
    DISTINCT i.Item_Name_Id
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction IN (@UserActionInsert, @UserActionUpdate);

INSERT INTO DemandServices (ServiceId)
SELECT
    EntityId
    FROM @Service;

UPDATE @Service
SET
    Id = tt.MaxId
    FROM @Service s
    CROSS APPLY (
        SELECT
            MAX(ID) AS MaxId
            FROM DemandServices ds WITH (NOLOCK)
            WHERE
                ds.ServiceId = s.EntityId
    ) tt;

INSERT INTO ServicesDailyDistribution
(
    ID,
    DemandDate,
    DemandHours
)
SELECT
    s.Id,
    dd.DemandDate,
    CASE
        WHEN @PNDUnit = @PNDUnitDays
        THEN dd.Effort * i.ConversionToDay
        ELSE dd.Effort
    END
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN @Service s
        ON i.Item_Name_Id = s.EntityId
    INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
        ON i.Item_Name_Id = dd.EntityId
        AND dd.Effort <> 0
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction IN (@UserActionInsert, @UserActionUpdate);
";
        /// <summary>
        /// Rewrites the per-period figures of each changed service. It first deletes the existing
        /// rows of updated items in the fiscal periods of their opportunity's billing office. The
        /// CTE then sums daily effort per fiscal period, converted to hours or days by billing type
        /// as in InsertOpportunityServiceQuery. Its second branch adds a 0-effort row for every
        /// overlapping period of an item that has zero planned hours and no daily rows. A period
        /// counts as overlapping when it holds the item's start or finish, or starts inside the
        /// item's range.
        /// </summary>
        private const string SaveOpportunityServiceFiscalPeriodQuery = @"
DELETE OpportunitySrvFiscalPeriods
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON i.Entity_Name_Id = o.OpportunityId
        AND o.Deleted = 0x0
    INNER JOIN FiscalPeriod fp WITH (NOLOCK)
        ON o.FPBillingOfficeId = fp.BillingOfficeId
        AND fp.Deleted = 0x0
    INNER JOIN OpportunitySrvFiscalPeriods osfp WITH (NOLOCK)
        ON o.OpportunityId = osfp.OpportunityId
        AND i.Item_Name_Id = osfp.OpportunityServiceId
        AND fp.FiscalYearId = osfp.FiscalYearId
        AND fp.FiscalPeriodId = osfp.FiscalPeriodId
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.UserAction IN (@UserActionUpdate);

WITH serviceFiscalPeriod (OpportunityId, ServicesId, FiscalYearId, FiscalPeriodId, Effort)
AS
(
    SELECT
        os.OpportunityId,
        os.ServicesId,
        fp.FiscalYearId,
        fp.FiscalPeriodId,
        SUM(CASE
            WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
            THEN
                CASE
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN dd.Effort * i.ConversionToDay
                    ELSE dd.Effort
                END
            ELSE
                CASE 
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN dd.Effort
                    ELSE ROUND((dd.Effort / i.ConversionToDay), 5)
                END
            END)
        FROM [~ResourceDemandItems] i WITH (NOLOCK)
        INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
            ON i.Item_Name_Id = dd.EntityId
        INNER JOIN OpportunityServices os WITH (NOLOCK)
            ON i.Item_Name_Id = os.ServicesId
        INNER JOIN Opportunity o WITH (NOLOCK)
            ON os.OpportunityId = o.OpportunityId
            AND o.Deleted = 0x0
        INNER JOIN FiscalPeriod fp WITH (NOLOCK)
            ON fp.Deleted = 0x0
            AND o.FPBillingOfficeId = fp.BillingOfficeId
            AND dd.DemandDate BETWEEN fp.StartDate AND fp.EndDate
        WHERE
            i.EntityType = @OpportunityServiceType
            AND i.SystemAction <> @SystemActionDelete
            AND i.UserAction IN (@UserActionInsert, @UserActionUpdate)
        GROUP BY
            os.OpportunityId,
            os.ServicesId,
            fp.FiscalYearId,
            fp.FiscalPeriodId
    UNION
    SELECT
        os.OpportunityId,
        os.ServicesId,
        fp.FiscalYearId,
        fp.FiscalPeriodId,
        0
        FROM [~ResourceDemandItems] i WITH (NOLOCK)
        INNER JOIN OpportunityServices os WITH (NOLOCK)
            ON i.Item_Name_Id = os.ServicesId
        INNER JOIN Opportunity o WITH (NOLOCK)
            ON os.OpportunityId = o.OpportunityId
            AND o.Deleted = 0x0
        INNER JOIN FiscalPeriod fp WITH (NOLOCK)
            ON fp.Deleted = 0x0
            AND o.FPBillingOfficeId = fp.BillingOfficeId
            AND (i.Item_PlannedStart BETWEEN fp.StartDate AND fp.EndDate
                OR
                i.Item_PlannedFinish BETWEEN fp.StartDate AND fp.EndDate
                OR
                fp.StartDate BETWEEN i.Item_PlannedStart AND i.Item_PlannedFinish)
        WHERE
            i.EntityType = @OpportunityServiceType
            AND i.SystemAction <> @SystemActionDelete
            AND i.UserAction IN (@UserActionInsert, @UserActionUpdate)
            AND i.Item_PlannedHours = 0
            AND NOT EXISTS(
                SELECT
                    TOP 1 1
                    FROM [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
                    WHERE
                        i.Item_Name_Id = dd.EntityId)
)
INSERT INTO OpportunitySrvFiscalPeriods
(
    OpportunityId,
    OpportunityServiceId,
    FiscalYearId,
    FiscalPeriodId, 
    EstimatedTime,
    BillingRate,
    CostRate,
    BillingAmount,
    CostAmount, 
    EstimatedTimeType,
    ConversionToDay,
    WorkingDays
)
SELECT 
    os.OpportunityId,
    os.ServicesId,
    sfp.FiscalYearId,
    sfp.FiscalPeriodId,
    sfp.Effort,
    os.NegotiatedBillingRate,
    os.NegotiatedCostRate,
    ROUND((os.NegotiatedBillingRate * sfp.Effort), 2) AS BillingAmount,
    ROUND((os.NegotiatedCostRate * sfp.Effort), 2) AS CostAmount,
    CASE
        WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
        THEN 'H'
        ELSE 'D'
	END,
    i.ConversionToDay,
    tt.Duration
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN OpportunityServices os WITH (NOLOCK)
        ON i.Item_Name_Id = os.ServicesId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON os.OpportunityId = o.OpportunityId
        AND o.Deleted = 0x0
    INNER JOIN serviceFiscalPeriod sfp
        ON sfp.OpportunityId = os.OpportunityId
        AND sfp.ServicesId = os.ServicesId
    INNER JOIN FiscalPeriod fp WITH (NOLOCK)
        ON fp.Deleted = 0x0
        AND sfp.FiscalPeriodId = fp.FiscalPeriodId
    CROSS APPLY (
        SELECT
            COUNT(1) AS Duration
            FROM ResourceWorkingDays wd WITH (NOLOCK)
            WHERE
                wd.ResourceId = i.Resource_Name_Id
                AND wd.WorkingDate BETWEEN
                    CASE
                        WHEN i.Item_PlannedStart > fp.StartDate
                        THEN i.Item_PlannedStart
                        ELSE fp.StartDate
                    END
                    AND
                    CASE
                        WHEN i.Item_PlannedFinish < fp.EndDate
                        THEN i.Item_PlannedFinish
                        ELSE fp.EndDate
                    END
    ) tt
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction IN (@UserActionInsert, @UserActionUpdate);
";
        /// <summary>
        /// Brings each updated, non-system-deleted service in line with its item. Dates,
        /// EstimatedTime and ServiceTotal are derived the same way as in
        /// InsertOpportunityServiceQuery. WorkingDays takes the item's Duration, and UpdatedBy is
        /// the caller's ResourceId. Stored rates are left unchanged, so ServiceTotal uses the
        /// service's current NegotiatedBillingRate.
        /// </summary>
        private const string UpdateOpportunityServiceQuery = @"
UPDATE OpportunityServices
SET
    StartDate = i.Item_PlannedStart,
    EndDate = i.Item_PlannedFinish,
    EstimatedTime =
        CASE
            WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
            THEN
                CASE
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN i.Item_PlannedHours * i.ConversionToDay
                    ELSE i.Item_PlannedHours
                END
            ELSE
                CASE
                    WHEN @PNDUnit = @PNDUnitDays
                    THEN i.Item_PlannedHours
                    ELSE ROUND((i.Item_PlannedHours / i.ConversionToDay), 5)
                END
        END,
    UpdatedOn = @Now,
    UpdatedBy = @ResourceId,
    ServiceTotal =
        ROUND(
            (CASE
                WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
                THEN
                    CASE
                        WHEN @PNDUnit = @PNDUnitDays
                        THEN i.Item_PlannedHours * i.ConversionToDay
                        ELSE i.Item_PlannedHours
                    END
                ELSE
                    CASE
                        WHEN @PNDUnit = @PNDUnitDays
                        THEN i.Item_PlannedHours
                        ELSE ROUND((i.Item_PlannedHours / i.ConversionToDay), 5)
                        END
            END * os.NegotiatedBillingRate), 5),
    ConversionToDay = i.ConversionToDay,
    WorkingDays = i.Duration,
    EstimatedTimeType =
        CASE
            WHEN ISNULL(o.BillingType,'H') in ('H', 'MH', 'F')
            THEN 'H'
			ELSE 'D'
        END,
	WorkingDaysUpdatedOn = @Now
    FROM [~ResourceDemandItems] i WITH (NOLOCK)
    INNER JOIN OpportunityServices os WITH (NOLOCK)
        ON i.Item_Name_Id = os.ServicesId
    INNER JOIN Opportunity o WITH (NOLOCK)
        ON o.OpportunityId = os.OpportunityId
        AND o.Deleted = 0x0
    WHERE
        i.EntityType = @OpportunityServiceType
        AND i.SystemAction <> @SystemActionDelete
        AND i.UserAction IN (@UserActionUpdate);
";
        /// <summary>
        /// Supplies the connection that runs the whole batch. SaveOpportunityService disposes each
        /// connection it obtains.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Holds the context of the Save call in progress. Save sets it before
        /// SaveOpportunityService reads ResourceId from it.
        /// </summary>
        private IExecutionContext _executionContext;
        /// <summary>
        /// Holds the SQL fragments of one save in run order. It is cleared at the start of each
        /// save, so fragments from an earlier call are never run again.
        /// </summary>
        private readonly IList<string> _sqlStatements = new List<string>();

        public OpportunityServiceUpdater(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            this._connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Tells callers that this updater handles DemandType.OpportunityService.
        /// </summary>
        public DemandType DemandType => DemandType.OpportunityService;

        /// <summary>
        /// Save data
        /// </summary>
        /// <param name="executionContext"></param>
        public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // An empty ResourceId is refused because the batch writes it as CreatedBy and
            // UpdatedBy and passes it to ParseQueryForTempDb.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }

            // Stored in a field so the private steps can reach it without parameters.
            this._executionContext = executionContext;

            return this.SaveOpportunityService();
        }

        /// <summary>
        /// Get entity Id updated
        /// </summary>
        private void GetUpdatedOpportunityService()
        {
            this._sqlStatements.Add(GetUpdatedOpportunityServiceQuery);
        }

        /// <summary>
        /// Delete deleted Opportunity service
        /// </summary>
        private void DeleteOpportunityService()
        {
            this._sqlStatements.Add(DeleteOpportunityServiceQuery);
        }

        /// <summary>
        /// Insert new Opportunity service
        /// </summary>
        private void InsertOpportunityService()
        {
            this._sqlStatements.Add(InsertOpportunityServiceQuery);
        }

        /// <summary>
        /// Prepare general data before saving
        /// </summary>
        private void PrepareGeneralQuery()
        {
            this._sqlStatements.Add(GeneralSavingQuery);
        }

        /// <summary>
        /// Prepare some data to save to database
        /// </summary>
        private void PrepareDataBeforeSave()
        {
            this._sqlStatements.Add(PrepareDataBeforeSaveQuery);
        }

        /// <summary>
        /// Save fiscal period data
        /// </summary>
        private void SaveOpportunityFiscalPeriod()
        {
            this._sqlStatements.Add(SaveOpportunityFiscalPeriodQuery);
        }

        /// <summary>
        /// Add OpportunityService
        /// </summary>
        private IEnumerable<DemandChange> SaveOpportunityService()
        {
            // Clearing first makes each call build a fresh batch.
            this._sqlStatements.Clear();
            // Must come first, because its DECLAREs feed every later fragment.
            this.PrepareGeneralQuery();
            // Runs before any service or period row changes, so it still sees the periods that
            // updated services had before this save.
            this.PrepareDataBeforeSave();
            // Inserts come before the period steps, which join OpportunityServices by item id and
            // would skip services not yet created.
            this.InsertOpportunityService();
            // Handles user action 'U' only, while the insert handles 'I', so an item is written by
            // at most one of the two.
            this.UpdateOpportunityService();
            this.SaveOpportunityServiceFiscalPeriod();
            // Sums the per-service period rows written just before it, so it must follow
            // SaveOpportunityServiceFiscalPeriod.
            this.SaveOpportunityFiscalPeriod();
            // Runs after the period steps. By then the period rows of system-deleted items are
            // removed and left out of the new totals.
            this.DeleteOpportunityService();
            // Each run adds new DemandServices rows rather than reusing old ones, so daily rows
            // keyed by earlier IDs are left untouched.
            this.SaveOpportunityServiceDailyDistribution();
            // Added last, since its rows are the only result set of the batch.
            this.GetUpdatedOpportunityService();

            using (var conn = this._connectionProvider.GetConnection())
            {
                // Joining with newlines keeps every fragment in one batch, so the variables
                // declared at the top stay in scope throughout.
                var query = string.Join(Environment.NewLine, this._sqlStatements);

                // The single Dapper parameter supplies @ResourceId. Each returned row's EntityId
                // becomes an EntityChange for that service, and a batch with no matching items
                // yields an empty list.
                return conn
                    .Query(query.ParseQueryForTempDb(this._executionContext.ResourceId, AlbezoEntity.ResourceSchedulingTemp, true), param: new { this._executionContext.ResourceId })
                    .ToList()
                    .Select(x => new DemandChange(ChangeType.EntityChange, (Guid)x.EntityId))
                    .ToList();
            }
        }

        /// <summary>
        /// Save opportunity service daily distribution
        /// </summary>
        private void SaveOpportunityServiceDailyDistribution()
        {
            this._sqlStatements.Add(SaveOpportunityServiceDailyDistributionQuery);
        }

        /// <summary>
        /// Save Opportunity service fiscal period
        /// </summary>
        private void SaveOpportunityServiceFiscalPeriod()
        {
            // Its insert prices each period as NegotiatedBillingRate and NegotiatedCostRate times
            // effort, rounded to 2 places. WorkingDays counts the resource's ResourceWorkingDays
            // from the later of planned start and period start to the earlier of planned finish
            // and period end. For example, a plan over days 10 to 25 against a period of days 1 to
            // 20 counts working days 10 to 20. It must follow the insert and update steps, since
            // it joins OpportunityServices by item id.
            this._sqlStatements.Add(SaveOpportunityServiceFiscalPeriodQuery);
        }

        /// <summary>
        /// Update existing Opportunity service
        /// </summary>
        private void UpdateOpportunityService()
        {
            this._sqlStatements.Add(UpdateOpportunityServiceQuery);
        }
    }
}
