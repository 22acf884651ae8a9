using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Albezo.Controls.Search
{
    /// <summary>
    /// What GetSearchCriteria decides for one search: either the SQL text (or stored procedure name)
    /// with its parameters, or, when UseCSLA is set, the name-value list already fetched; and the
    /// columns the drop-down shows.
    /// </summary>
    public class MultiPurposeDropDownListSearchCriteria
    {
        public StringBuilder Sql { get; set; }

        /// <summary>CPDBParameter items, as DBAccess.ExecuteDataSet takes them.</summary>
        public ArrayList DbParams { get; set; }

        public CommandType CommandType { get; set; }

        public string[] ColumnNames { get; set; }

        public bool UseCSLA { get; set; }

        /// <summary>The name-value list, or the list of result rows built from one.</summary>
        public object NameValueList { get; set; }

        public MultiPurposeDropDownListSearch.SearchType SearchType { get; set; }
    }

    public static partial class MultiPurposeDropDownListSearch
    {
        /// <summary>
        /// The id of the synthetic "All" entry that some searches put first (string 40483), the same
        /// id the name-value lists give their synthetic entry.
        /// </summary>
        private static readonly Guid ALLID = new Guid("00000000-0000-0000-0000-000000000001");

        /// <summary>The searches a drop-down can ask for (the searchQuery value of the request, by name).</summary>
        public enum SearchType
        {
            /// <summary>No search chosen; eTbl refuses a drop-down left at 0.</summary>
            Undefined = 0,
            /// <summary>Set on a drop-down that sends no searchQuery (MultiPurposeDropDownList leaves it out).</summary>
            StartsWith,
            ActiveBillingOffices,
            WorkgroupBillingOffice,
            CustomCodeSettingsBillingOffice,
            PortfolioBillingOffice,
            PortfolioCodes,
            PortfolioItemCodes,
            EmailRecipient,
            InvoiceEmailRecipient,
            GetRelatedRequests,
            CustomerWorkLocationGroup,
            CustomerWorkLocation,
            TimeSheetParentEntity,
            TimeSheetTask,
            TimeSheetWorkLocationGroup,
            TimeSheetWorkLocation,
            TimeSheetWorkCodeCategory,
            TimeSheetWorkCode,
            TimeSheetCodes,
            CampaignCustomer,
            ParentCustomer,
            Provinces,
            AccountManagers,
            TeleMarketers,
            SalesReps,
            ContactCustomer,
            EngProdParentEP,
            FundingSourceEntity,
            MarketingContact,
            ProdResource,
            InternalContact,
            FundingSourceOwner,
            EngFFParentFF,
            EngSrvBillingOffice,
            BRBillingRole,
            EngagementCustomer,
            ProjectBudgetCustomer,
            EngagementBillingOffice,
            EngagementManager,
            WorkflowEngagements,
            WorkflowProjects,
            WorkPerformedFor,
            AssociatedEngagement,
            EngagementCostCenter,
            EngagementTimeApprover,
            EngagementAltTimeApprover,
            EngagementExpenseApprover,
            EngagementAltExpenseApprover,
            EngagementSecondLevelApprover,
            ProductContact,
            BillingOfficeRoles,
            RequestOriginatRequest,
            RequestInitiator,
            RequestCustomer,
            RequestEngagement,
            RequestProject,
            RequestProduct,
            RequestPriority,
            RequestCategory,
            RequestSubCategory,
            RequestSupportDesk,
            WFApprovalStepReassign,
            RequestResponsible,
            AdvanceResource,
            RequestAssignment,
            RequestResource,
            RequestWorkgroup,
            ProjectFPBillingOffice,
            ProjectCostCenter,
            CustomerBillingOffice,
            ProjBillingOffice,
            ProjectTeamBillingOffice,
            ProjectTeamBillingRole,
            BudgetBillingRole,
            BudgetFixedFeeList,
            OpportunitySalesRep,
            OpportunityContact,
            OpportunityBillingOffice,
            OpportunityRequestId,
            OpportunityFPBillingOffice,
            OpportunityCostCenter,
            OpportunityServiceBillingOffice,
            OpportunityServiceResource,
            ResourceRequestRequestedResource,
            ResourceRequestInitiator,
            ResourceRequestResourceManager,
            ResourceRequestResourceManagerByWGId,
            ResourceRequestAssignedResource,
            ResourceRequestBillingOffice,
            ExpenseWorklocationGroup,
            ExpenseWorklocation,
            ExpenseWorkCodeCategory,
            ExpenseWorkCode,
            ExpenseCategory,
            ExpenseType,
            ExpenseTypeFilter,
            ExpenseTypeList,
            ExpenseCustomer,
            ExpenseEngagement,
            ExpenseProject,
            ExpenseAssociatedTaskId,
            ExpenseFixedFee,
            ExpenseCreateReportEngagement,
            ResourceTimeApp,
            ResourceExpApp,
            ResourceGlobalWorkgroup,
            ResourceReportsTo,
            ResourcesExemptResRequest,
            GetClients,
            GetClientIds,
            InvoiceCustomer,
            BudgetEngagement,
            BudgetProject,
            MaterialCustomer,
            MaterialEngagement,
            MaterialProject,
            MaterialEngagementProduct,
            MaterialBudgetProduct,
            Resources,
            GenericUDFCode,
            BudgetRequest,
            PrefferedResources,
            TblFilterField,
            Currency,
            Task,
            BudgetFixedFee,
            UDFCode,
            TaskEngagementProduct,
            Functions,
            BudgetItemType,
            InvoiceEmailContact,
            SupportSearchRequestType,
            SupportSearchProduct,
            EngagementWorkLocationGroups,
            EngagementWorkLocations,
            ExportBatchNumNames,
            ExportPubToResendNames,
            ExportPubToResendNumbers,
            ExportCategoryNames,
            ExportNames,
            ExportFileDefinitionNames,
            ExportGroupNames,
            ExportLineNames,
            ExportColumnNames,
            ExportViewNames,
            tblFilterProduct,
            ExportGroupByNames,
            BillingRoleByEngagement,
            BillingRoleByEngagementForTask,
            TeamMembers,
            RequestTypes,
            EmailNotificationsConditionValues,
            WorkflowStateConfigurationConditionValues,
            FiscalYears,
            ResourceQualificationCategories,
            WorkflowProcesses,
            RequestQueueCriteriaValues,
            ExportPublishingSetupViews,
            ExpenseWorkgroup,
            WorkgroupsForTask,
            CustomCodeSettingsDefaultValue,
            CognosWorkspace,
            WorkflowTransition,
            ConditionalFormulas,
            ConfigConditionFilterFieldValues,
            RecoverableTaxExpenseCategory,
            RecoverableTaxExpenseType,
            RecoverableTaxWorklocationGroup,
            RecoverableTaxWorklocation,
            TaxSchedule,
            TaxWorkLocationGroups,
            TaxWorkLocations,
            TaxWorkCodeCategories,
            TaxWorkCodes,
            ProductCategories,
            ProductCategoriesNotEmpty,
            Products,
            ProjectPhase,
            FixedFeesForTask,
            WorkCodeCategoryForTask,
            WorkCodeForTask,
            WorkGroupLocationForTask,
            WorkLocationForTask,
            RequestForTask,
            ResourcesForTask,
            GlobalWorkgroupsForTask,
            RequestedResourceForTask,
            ProductsForTask,
            RSWEditEntityByType,
            ResourceRequestCustomer,
            ResourceRequestEngagement,
            ResourceRequestProject,
            ResourceRequestTask,
            ServiceSchedulerCustomer,
            ResourceLocation
        }

        /// <summary>One option of the drop-down: its id, the shown column values and the row attributes.</summary>
        public class SearchItem
        {
            public Guid Key { get; set; }

            public string[] Value { get; set; }

            public Dictionary<string, string> Attributes { get; set; }
        }

        /// <summary>
        /// Turns a search's result into options. searchResult is the name-value list of the criteria
        /// (name-value pairs or result rows) when useCSLA is set, otherwise the rows of the query.
        /// Each option takes its key from the row's id, one value per shown column, and the remaining
        /// values as attributes named as their column or member.
        /// </summary>
        public static IEnumerable<SearchItem> GetSearchQuery(SearchType searchType, object searchResult, Dictionary<string, string> searchParams, bool useCSLA)
        {
            if (searchResult == null)
            {
                return Enumerable.Empty<SearchItem>();
            }

            string[] columns = ShownColumns(searchType);
            if (useCSLA)
            {
                return ((IEnumerable)searchResult).Cast<object>().Select(item => FromListItem(searchType, item, columns));
            }

            return ((IEnumerable<DataRow>)searchResult).Select(row => FromRow(row, columns.Length));
        }

        /// <summary>The columns GetSearchCriteria names for the searches that show more than one.</summary>
        private static string[] ShownColumns(SearchType searchType)
        {
            switch (searchType)
            {
                case SearchType.EmailRecipient:
                case SearchType.InvoiceEmailRecipient:
                    return new[] { "Name", "Email", "Type", "SubType" };
                case SearchType.ExpenseType:
                    return new[] { "ExpTypeName", "Name" };
                case SearchType.BudgetFixedFeeList:
                    return new[] { "DeliverableName", "BudgetFixedFeeDate", "DeliverableAmount" };
                case SearchType.MaterialEngagementProduct:
                    return new[] { "Name", "ProductDate", "Description" };
                case SearchType.MaterialBudgetProduct:
                    return new[] { "ProductName", "ProductDate", "Description" };
                case SearchType.WorkflowProcesses:
                    return new[] { "StateName", "ProcessName", "Active" };
                case SearchType.WorkflowTransition:
                    return new[] { "TransitionName", "FromState", "ToState" };
                default:
                    return new[] { "Name" };
            }
        }

        /// <summary>
        /// A query row: the first column is the id, the next ones are shown, the rest are attributes.
        /// A first column that holds no id becomes an attribute too.
        /// </summary>
        private static SearchItem FromRow(DataRow row, int shown)
        {
            DataColumnCollection columns = row.Table.Columns;
            var item = new SearchItem { Value = new string[shown] };
            var attributes = new Dictionary<string, string>();

            if (!TryGetId(row[0], out Guid key))
            {
                attributes[columns[0].ColumnName] = Text(row[0]);
            }
            item.Key = key;

            for (int i = 0; i < shown; i++)
            {
                item.Value[i] = i + 1 < columns.Count ? Text(row[i + 1]) : string.Empty;
            }

            for (int i = shown + 1; i < columns.Count; i++)
            {
                attributes[columns[i].ColumnName] = Text(row[i]);
            }

            item.Attributes = attributes.Count > 0 ? attributes : null;
            return item;
        }

        /// <summary>
        /// A name-value pair (its key, and its value shown) or a result row of a list: the shown
        /// columns are read from the members of the same name (or containing it), the id from the
        /// first member that holds one, and the other members become attributes.
        /// </summary>
        private static SearchItem FromListItem(SearchType searchType, object item, string[] columns)
        {
            var result = new SearchItem { Value = new string[columns.Length] };
            object value = item;
            bool keyed = false;

            Type type = item.GetType();
            if (type.IsGenericType && type.Name.StartsWith("NameValuePair", StringComparison.Ordinal))
            {
                object pairKey = type.GetProperty("Key").GetValue(item, null);
                value = type.GetProperty("Value").GetValue(item, null);
                keyed = TryGetId(pairKey, out Guid key);
                result.Key = key;
            }

            if (value == null || value is string || value.GetType().IsPrimitive)
            {
                result.Value[0] = Text(value);
                for (int i = 1; i < columns.Length; i++) result.Value[i] = string.Empty;
                return result;
            }

            List<KeyValuePair<string, object>> members = Members(value);
            if (!keyed)
            {
                // The material products list its engagement products: their id is the engagement product's.
                string keyMember = searchType == SearchType.MaterialEngagementProduct ? "EngagementProductId" : null;
                int index = members.FindIndex(m => keyMember == null ? TryGetId(m.Value, out _) : m.Key == keyMember);
                if (index >= 0)
                {
                    TryGetId(members[index].Value, out Guid key);
                    result.Key = key;
                    members.RemoveAt(index);
                }
            }

            for (int i = 0; i < columns.Length; i++)
            {
                int index = FindMember(members, columns[i]);
                result.Value[i] = index >= 0 ? Text(members[index].Value) : string.Empty;
                if (index >= 0) members.RemoveAt(index);
            }

            var attributes = members.Where(m => m.Value != null).ToDictionary(m => m.Key, m => Text(m.Value));
            result.Attributes = attributes.Count > 0 ? attributes : null;
            return result;
        }

        /// <summary>The public instance properties and fields the result class itself declares.</summary>
        private static List<KeyValuePair<string, object>> Members(object value)
        {
            const BindingFlags Declared = BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly;
            Type type = value.GetType();
            return type.GetFields(Declared).Select(f => new KeyValuePair<string, object>(f.Name, f.GetValue(value)))
                .Concat(type.GetProperties(Declared).Where(p => p.GetIndexParameters().Length == 0 && p.GetGetMethod() != null)
                    .Select(p => new KeyValuePair<string, object>(p.Name, p.GetValue(value, null))))
                .ToList();
        }

        /// <summary>The member named as the column, else one whose name holds the column's or the other way
        /// round, else (for a name) the first text member.</summary>
        private static int FindMember(List<KeyValuePair<string, object>> members, string column)
        {
            int index = members.FindIndex(m => string.Equals(m.Key, column, StringComparison.OrdinalIgnoreCase));
            if (index < 0) index = members.FindIndex(m => m.Key.IndexOf(column, StringComparison.OrdinalIgnoreCase) >= 0);
            if (index < 0) index = members.FindIndex(m => column.IndexOf(m.Key, StringComparison.OrdinalIgnoreCase) >= 0);
            if (index < 0 && column.EndsWith("Name", StringComparison.Ordinal)) index = members.FindIndex(m => m.Value is string);
            return index;
        }

        private static bool TryGetId(object value, out Guid id)
        {
            if (value is Guid guid)
            {
                id = guid;
                return true;
            }

            id = Guid.Empty;
            return value is string text && Guid.TryParse(text, out id);
        }

        private static string Text(object value)
        {
            if (value == null || value == DBNull.Value) return string.Empty;
            if (value is bool flag) return flag ? "true" : "false";
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }
    }
}
