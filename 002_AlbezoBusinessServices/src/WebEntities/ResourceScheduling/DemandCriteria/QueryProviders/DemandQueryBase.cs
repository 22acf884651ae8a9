/*
 * Builds SQL text that fills the [~ResourceDemandItems] table and then prunes it by resource
 * request status. GetInsert wraps a caller's SELECT in an INSERT over a fixed column list plus
 * optional extra columns, filling its placeholders from the workgroup settings and the commit
 * criteria. GetResourceRequestStatusFilterQuery yields a DELETE that drops rows of one demand kind
 * whose status was not chosen.
 */
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    public class DemandQueryBase
    {
        #region Private Static Fields

        private const string DemandItemQueryInsert =
            "IF @StartDate IS NULL AND @FinishDate IS NULL\r\n" +
            "BEGIN\r\n        " +
            "SET @StartDate = dbo.F_DropTime(GETDATE());\r\n        " +
            "SET @FinishDate = DATEADD(dd, @DaysToDisplay, @StartDate);      \r\nEND;\r\n" +
            "INSERT INTO [~ResourceDemandItems]({0}) {1};";

        /// <summary>
        /// Values are inserted in this order, followed by any optional columns, so the SELECT given
        /// to GetInsert must yield values in the same order and count.
        /// </summary>
        private static readonly IEnumerable<string> FixedInsertColumns =
            new List<string>
            {
                "Resource_Name_ID",
                "Resource_Name",
                "Resource_Workgroup_ID",
                "Resource_Workgroup",
                "Resource_PrimaryFunction_Id",
                "Resource_PrimaryFunction",
                "Resource_Location_Id",
                "Resource_Location",
                "Entity_Name_ID",
                "[Entity_Name]",
                "EntityType",
                "Entity_EntityType",
                "Item_Name_ID",
                "Item_Name",
                "Item_PlannedStart",
                "Item_PlannedFinish",
                "Item_PlannedHours",
                "Item_EstimatedHours",
                "Item_ResourceRequestNumber_ID",
                "Item_ResourceRequestNumber",
                "Item_ResourceRequestStatus",
                "Item_RequestedResource_ID",
                "Item_RequestedResource",
                "Item_Comments",
                "Entity_Billable",
                "Task_Billable",
                "Item_Committed",
                "Item_Function_ID",
                "Item_Function",
                "Item_SoftBooked",
                "ConversionToday",
                "TaskId",
                "EditAccess",
                "DeleteAccess"
            };
        #endregion

        #region Protected Methods

        /// <summary>
        /// The query argument is itself a format string, so any literal braces in it must be
        /// doubled: {0} gets the edit-access literal and {1} an extra commit filter. preparedQuery
        /// is placed unchanged before the whole batch.
        /// </summary>
        protected string GetInsert(
            string query,
            DemandTypeCriteriaModel criteria,
            WorkgroupSettingsModel workgroupSettings,
            IEnumerable<string> optionalColumns = null,
            string preparedQuery = "")
        {
            preparedQuery.ArgumentIsNotNull("preparedQuery");
            query.ArgumentIsNotNull("query");
            criteria.ArgumentIsNotNull("criteria");
            workgroupSettings.ArgumentIsNotNull("workgroupSettings");

            // A null optional list adds no columns.
            var insertColumns = FixedInsertColumns.Concat(optionalColumns ?? new List<string>());
            // Example: with EditAccessRequired true, {0} becomes 0x00, and with Committed true and
            // NonCommitted false, {1} becomes " AND sc.Committed = 0x01". When both flags match,
            // whether both set or both clear, {1} is empty and no commit filter applies.
            return string.Join(
                string.Empty,
                preparedQuery,
                string.Format(
                    DemandItemQueryInsert,
                    string.Join(", ", insertColumns),
                    string.Format(
                        query,
                        workgroupSettings.EditAccessRequired ? "0x00" : "0x01",
                        criteria.Committed != criteria.NonCommitted ? " AND sc.Committed = " + (criteria.Committed ? "0x01" : "0x00") : string.Empty)));
        }

        protected string GetResourceRequestStatusFilterQuery(DemandType demandType, ResourceRequestStatusCriteriaModel criteria)
        {
            criteria.ArgumentIsNotNull("criteria");

            // When no statuses are chosen there is no pruning, and every row of this kind is kept.
            if (!criteria.Criterias.Any())
            {
                return string.Empty;
            }

            // [~ResourceDemandItems].EntityType holds the kind's three-letter code (ENG, OPP, PRJ,
            // PRT, CAL, REQ). The kind's number has other names too, so the code is looked up
            // rather than taken from ToString(), which may return any of them.
            var entityType = System.Enum.GetNames(typeof(DemandType))
                .FirstOrDefault(name => name.Length == 3 && name == name.ToUpperInvariant() && (DemandType)System.Enum.Parse(typeof(DemandType), name) == demandType)
                ?? demandType.ToString();

            // Example: ids A and B give rr.Code NOT IN ('A','B'), which deletes rows whose status
            // description belongs to any other code. Quotes in ids are doubled and null ids become
            // ''. Rows with an empty or NULL status fail the LEN test and stay.
            return string.Format(
                "DELETE [~ResourceDemandItems]\r\n" +
                "FROM [~ResourceDemandItems] di WITH(NOLOCK)\r\n" +
                "WHERE di.EntityType =  '{0}'\r\n      AND LEN(di.Item_ResourceRequestStatus) > 0\r\n      AND di.Item_ResourceRequestStatus IN\r\n(\r\n    " +
                "SELECT rr.Description\r\n    " +
                "FROM ResourceRequestStatus rr WITH(NOLOCK)\r\n    " +
                "WHERE rr.Code NOT IN ({1})\r\n);",
                entityType,
                string.Join(",", criteria.Criterias.Select(x => "'" + (x.Id ?? string.Empty).Replace("'", "''") + "'")));
        }

        #endregion
    }
}
