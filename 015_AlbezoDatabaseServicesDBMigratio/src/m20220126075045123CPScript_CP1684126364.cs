/*
 * Records a one-way change to two catalogue tables as a FluentMigrator migration. Up passes one
 * T-SQL script to Execute.Sql, and Down refuses to run. The script works in a fixed order. It adds
 * twelve DBFields rows describing columns on Project, Tasks, Resources and other tables. It then
 * deletes and retypes some DBFields rows and deletes AlbezoObjects rows by exact name. Last, it
 * inserts AlbezoObjects rows, each behind an existence check. No C# state is shared, and the
 * runner calls Up once per database, in version order.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// The tag lets a runner set up with tags include or leave out this migration by the name
    /// CPScript. The version 20220126075045123 fixes its place in the runner's ascending order. It
    /// is also the key FluentMigrator writes to its version table once Up succeeds. A database that
    /// already holds this key skips the script, so the DBFields inserts, which have no existence
    /// check, are not added twice. Changing the number makes the migration count as new, so it
    /// would run again on databases that already applied it.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220126075045123)]
    public class m20220126075045123CPScript_CP1684126364 : Migration
    {
        /// <summary>
        /// Down is what the runner calls to roll this version back. Nothing in this class keeps the
        /// DBFields and AlbezoObjects rows that Up deletes, so Down has nothing to restore from.
        /// </summary>
        public override void Down()
        {
            // A rollback to any target version below 20220126075045123 reaches this migration and
            // stops here with NotSupportedException. A rollback to this version or a higher one
            // never calls Down.
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// The steps apply only catalogue changes, recorded in DBFields and AlbezoObjects. No
        /// table, column or other object is created or dropped here.
        /// </summary>
        public override void Up()
        {

			// GO is a batch separator, not T-SQL, so the script relies on the SQL Server processor
			// splitting on it; each batch then runs on its own. The DBFields inserts set EntityId
			// and FieldId to empty strings and all PCID columns to 0. Nullable columns get
			// IsNullable 1 with ColumnDefault '', and bit columns get IsNullable 0 with a numeric
			// default. For example, SyncProjectPlace gets default 0 and EnableNotification gets 1.
			// The DELETE on ColumnName 'Asset' has no TableName filter, so it removes that column
			// name from every table. Each IF NOT EXISTS covers only the single INSERT...SELECT
			// that follows it.
			Execute.Sql(@"
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Project', 'PPWorkspaceId'
, 'Part of Service/Project - Project', 'Project workspaceId', 'Project workspace', 'varchar(36)'
, 1, '', 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Project', 'PPWorkspaceLink'
, 'Part of Service/Project - Project', 'Link to Projectplace workspace on project profile', 'Project workspace', 'varchar(2048)'
, 1, '', 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Project', 'SyncProjectPlace'
, 'Part of Service/Project - Project', 'Send updates to Projectplace', 'Project workspace', 'bit'
, 0, 0, 0, 0
, 0, 0

INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Tasks', 'PPActivityId'
, 'Part of Service/Tasks - Tasks', 'Projectplace task ID', 'Project workspace', 'varchar(36)'
, 1, '', 0, 0
, 0, 0

INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Tasks', 'PPActivityLink'
, 'Part of Service/Tasks - Tasks', 'Projectplace task link', 'Project workspace', 'varchar(2048)'
, 1, '', 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Tasks', 'IsPPActivityComplete'
, 'Part of Service/Tasks - Tasks', 'Projectplace task complete', 'Project workspace', 'BIT'
, 0, 0, 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Tasks', 'PPActivityCompletionDate'
, 'Part of Service/Tasks - Tasks', 'Projectplace task completion date', 'Project workspace', 'datetime'
, 1, '', 0, 0
, 0, 0

INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'Resources', 'EnableNotification'
, 'Part of Service/Resource - Resources', 'Enable notification', 'Project workspace', 'BIT'
, 0, 1, 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'SectionItem', 'Route'
, 'Part of Application/System - SectionItem', 'Route', 'Part of Application/System', 'varchar(255)'
, 1, '', 0, 0
, 0, 0
INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'TimeZone', 'NameDST'
, 'Part of Support/Request - TimeZone', 'DST Name', 'Part of Support/Request', 'nvarchar(200)'
, 1, '', 0, 0
, 0, 0

INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'UtilizationExceptions', 'NonWorkingDay'
, 'Part of Application/System - UtilizationExceptions', 'NonWorkingDay', 'WorkforcePlanning', 'BIT'
, 0, 0, 0, 0
, 0, 0

INSERT DBFields ([EntityId], [FieldId], [TableName], [ColumnName]
, [TableComment], [ColumnComment], [FunctionalArea], [ColumnDatatype]
, [IsNullable], [ColumnDefault], [IsReadOnly], [ColumnPCID]
, [FunctionalAreaPCID], [TablePCID])
SELECT '','', 'ServerSettings', 'EnableProjectPlaceSync'
, 'Part of Application/System - ServerSettings', 'EnableProjectPlaceSync', 'Part of Application/System', 'BIT'
, 0, 0, 0, 0
, 0, 0
GO
DELETE DBFields WHERE TableName = 'RecentAccess' AND ColumnName = 'RecentAccessXml'
DELETE DBFields WHERE ColumnName ='Asset'
UPDATE DBfields SET ColumnDatatype = 'varchar(100)' WHERE TableName = 'CPMetadata' AND ColumnName = 'Field'
UPDATE DBfields SET ColumnDatatype = 'varchar(100)' WHERE TableName = 'CPMetadataExtension' AND ColumnName = 'Field'
GO
DELETE AlbezoObjects WHERE ObjectName = '[Asset]'
DELETE AlbezoObjects WHERE ObjectName = '[Asset].[FK_Asset_Manufacturer]'
DELETE AlbezoObjects WHERE ObjectName = '[Asset].[FK_Asset_Supplier]'
DELETE AlbezoObjects WHERE ObjectName = '[Asset].[IX_Asset_Assignee]'
DELETE AlbezoObjects WHERE ObjectName = '[Asset].[PK_Asset]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetLookup]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetLookup].[FK_AssetLookup_AssetOption]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetLookup].[PK_AssetLookup]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetOption]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetOption].[PK_AssetOption]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetSpecific]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetSpecific].[FK_AssetSpecific_Asset]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetSpecific].[PK_AssetSpecific]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetType]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetType].[PK_AssetType]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetTypeOption]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetTypeOption].[FK_AssetTypeOption_AssetOption]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetTypeOption].[FK_AssetTypeOption_AssetType]'
DELETE AlbezoObjects WHERE ObjectName = '[AssetTypeOption].[PK_AssetTypeOption]'
DELETE AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[IX_BudgetResourceDemand]'
DELETE AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[IX_BudgetResourceDemand_CPROWID]'
DELETE AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[IX_BudgetResourceDemand_ProjectId]'
DELETE AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[IX_BudgetResourceDemand_ResDemandDate]'
DELETE AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[PK_BudgetResourceDemand]'
DELETE AlbezoObjects WHERE ObjectName = '[CacheMonitor]'
DELETE AlbezoObjects WHERE ObjectName = '[CacheMonitor].[PK_CacheMonitor]'
DELETE AlbezoObjects WHERE ObjectName = '[CPMetadata].[Cache_TIUD_CPMetaData]'
DELETE AlbezoObjects WHERE ObjectName = '[daRequestFromCars_GetMap]'
DELETE AlbezoObjects WHERE ObjectName = '[GetActivitesByCreator]'
DELETE AlbezoObjects WHERE ObjectName = '[GetActivityDetails]'
DELETE AlbezoObjects WHERE ObjectName = '[GetAssetAssignee]'
DELETE AlbezoObjects WHERE ObjectName = '[GetRequestAssets]'
DELETE AlbezoObjects WHERE ObjectName = '[GlobalUDFAccess].[Cache_TID_GlobalUDFAccess]'
DELETE AlbezoObjects WHERE ObjectName = '[LoadActivitiesByOpportunity]'
DELETE AlbezoObjects WHERE ObjectName = '[LoadActivitiesBySalesRep]'
DELETE AlbezoObjects WHERE ObjectName = '[Outlook_GetActivity]'
DELETE AlbezoObjects WHERE ObjectName = '[ResourceExtension].[Cache_TIUD_ResourceExtension]'
DELETE AlbezoObjects WHERE ObjectName = '[SalesProjection]'
DELETE AlbezoObjects WHERE ObjectName = '[SalesProjectionUnknown]'
DELETE AlbezoObjects WHERE ObjectName = '[SaveAssetType]'
DELETE AlbezoObjects WHERE ObjectName = '[SC_DDAssetList]'
DELETE AlbezoObjects WHERE ObjectName = '[ServerSettings].[Cache_TIUD_ServerSettings]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_EngagementTopLevelTreeview]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_EngCusLevelTreeview]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_EngOppLevelTreeview]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_LeadLoadCust]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_LeadLoadSalesReps]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_LeadLoadUnassignedLeads]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_OppCustLevelTreeview]'
DELETE AlbezoObjects WHERE ObjectName = '[TV_OpportunityTopLevelTreeview]'
DELETE AlbezoObjects WHERE ObjectName = '[UDFConditionFieldFormula].[CP2009UDF_TIUD_UDFConditionFieldFormula]'
DELETE AlbezoObjects WHERE ObjectName = '[UDFConditionFormula].[CP2009UDF_TIUD_UDFConditionFormula]'
GO
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[AccessCheck_ResourceLink]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[AccessCheck_ResourceLink]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[AccessView_Project]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[AccessView_Project]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[API_GetIdsForProject]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[API_GetIdsForProject]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[API_GetIdsForTask]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[API_GetIdsForTask]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[BudgetResourceDemand].[TIUD_BudgetResourceDemand]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[BudgetResourceDemand].[TIUD_BudgetResourceDemand]','SQL_TRIGGER','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[BudgetResourceDemandRange]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[BudgetResourceDemandRange]','USER_TABLE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[BudgetResourceDemandRange].[PK_BudgetResourceDemandRange]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[BudgetResourceDemandRange].[PK_BudgetResourceDemandRange]','CLUSTERED INDEX','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[CheckProjectTeamRequest]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[CheckProjectTeamRequest]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[DBM_ChangeTriggerStatus]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[DBM_ChangeTriggerStatus]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[EVR_Budget].[CIX_EVR_Budget]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[EVR_Budget].[CIX_EVR_Budget]','CLUSTERED INDEX','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubProjectDelete]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubProjectDelete]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubProjectInitial]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubProjectInitial]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubProjectUpdate]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubProjectUpdate]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubTaskCreate]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubTaskCreate]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubTaskDelete]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubTaskDelete]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[ExportProjectPlaceExpPubTaskUpdate]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[ExportProjectPlaceExpPubTaskUpdate]','VIEW','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[F_HasInvoiceCreditNoteToApprover]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[F_HasInvoiceCreditNoteToApprover]','SQL_SCALAR_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[F_HasLateTask]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[F_HasLateTask]','SQL_SCALAR_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[F_HasUnstatusedTask]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[F_HasUnstatusedTask]','SQL_SCALAR_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[F_UrlEncode]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[F_UrlEncode]','SQL_SCALAR_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_GetAccessibleTeamFoldersbyEntityType]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_GetAccessibleTeamFoldersbyEntityType]','SQL_INLINE_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_GetDSTimeZone]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_GetDSTimeZone]','SQL_INLINE_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_GetNextUnSubmittedAndRejectedDate]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_GetNextUnSubmittedAndRejectedDate]','SQL_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_WFResourceReminderResolveDelegates]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_WFResourceReminderResolveDelegates]','SQL_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_WFResourceReminderResolveUDFDelegates]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_WFResourceReminderResolveUDFDelegates]','SQL_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[FT_WFResourceReminders]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[FT_WFResourceReminders]','SQL_TABLE_VALUED_FUNCTION','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetContractBillingInformation]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetContractBillingInformation]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetContractSummary]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetContractSummary]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetCustomerSummary]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetCustomerSummary]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetOpportunitySummary]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetOpportunitySummary]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetProjectFinanceCard]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetProjectFinanceCard]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetProjectFixedFeeRatio]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetProjectFixedFeeRatio]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetProjectSummary]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetProjectSummary]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetProjectWorkLocationsAndCodesByProject]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetProjectWorkLocationsAndCodesByProject]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetResourceSummary]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetResourceSummary]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[GetWorkLocationsAndCodesByContract]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[GetWorkLocationsAndCodesByContract]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[Opp_ForecastFinancialInfoFromProfile]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[Opp_ForecastFinancialInfoFromProfile]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[Opp_LoadExpenseWorkSheetFromProfile]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[Opp_LoadExpenseWorkSheetFromProfile]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[Opp_LoadFixedFeeWorkSheetFromProfile]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[Opp_LoadFixedFeeWorkSheetFromProfile]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[Opp_LoadProductWorkSheetFromProfile]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[Opp_LoadProductWorkSheetFromProfile]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[Opp_LoadServiceWorkSheetFromProfile]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[Opp_LoadServiceWorkSheetFromProfile]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Budget]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Budget]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_BudgetExpense]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_BudgetExpense]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_BudgetFixedFee]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_BudgetFixedFee]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_BudgetProduct]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_BudgetProduct]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_BudgetService]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_BudgetService]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Customer]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Customer]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Engagement]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Engagement]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Expense]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Expense]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_ExpenseReport]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_ExpenseReport]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_FundingSource]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_FundingSource]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Opportunity]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Opportunity]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Product]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Product]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Project]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Project]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Request]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Request]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Resource]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Resource]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_ResourceRequest]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_ResourceRequest]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[UpdateUDFCalculationField_Task]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[UpdateUDFCalculationField_Task]','SQL_STORED_PROCEDURE','Albezo'
IF NOT EXISTS(SELECT TOP 1 1 FROM AlbezoObjects WHERE ObjectName = '[WorkflowProcessInstance].[IX_WorkflowProcessInstance_WFProcessId]')
INSERT AlbezoObjects (ObjectName, ObjectType, AppName)
SELECT '[WorkflowProcessInstance].[IX_WorkflowProcessInstance_WFProcessId]','NONCLUSTERED INDEX','Albezo'
GO
			");
        }
    }
}
