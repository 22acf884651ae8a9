/*
 * Rebuilds, from a fixed set of GUIDs, the configuration for an event-driven export: a view
 * record, an export definition tree (name, file, group, line and four columns), an email
 * notification with one condition, an export-publishing entry and a daily schedule. All of it runs
 * as one SQL batch passed to Execute.Sql in Up. The batch first deletes the rows that carry those
 * IDs and then inserts them again, so a rerun replaces them rather than duplicating them, and any
 * manual edits to those rows are lost. The category row is handled differently: it is inserted
 * only when absent and is never deleted. TimeZone is only read.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Tags let a FluentMigrator runner include or skip this migration by tag. The numeric version
    /// in Migration fixes its place in the ascending order of migrations.
    /// TransactionBehavior.Default leaves transaction handling to the runner's normal setting.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211208032150487, TransactionBehavior.Default)]
    public class m20211208032150487CPScript_ExpPub_PPTaskDeleteSetup : Migration
    {
        /// <summary>
        /// No reverse script exists. Rolling back past this version fails, so any undo of the
        /// inserted configuration rows has to happen outside the migration.
        /// </summary>
        public override void Down()
        {
            // Throwing, instead of leaving the method empty, makes a down run stop here rather
            // than record a rollback that changed nothing.
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Deletes clear children first: completed, queued and error rows for the details ID, then
        /// the notification condition, the notification, the schedule and the details. After those
        /// come the columns, lines, groups and file definitions under the IE name ID, then the name
        /// itself, with IEView last. Inserts then go parent first. Each order column is MAX+1 over
        /// existing rows for its parent, and ISNULL turns no rows into 0. Because file definitions
        /// under this name were just deleted, FileOrder comes out as 1. The four columns get
        /// consecutive orders starting one above their line's maximum.
        /// </summary>
        public override void Up()
        {
            // In a verbatim C# string each doubled double quote becomes one, so the schedule XML
            // reaches SQL with ordinary attribute quotes. Each '''' inside the SQLCondition
            // literal is stored as '', so the stored condition compares against empty strings.
            // That condition yields 1 only for a deleted, non-draft task with an activity ID whose
            // project has a workspace ID and SyncProjectPlace set. The schedule begins one day
            // after execution. With an EST UTCOffset of -5, NextRunDateUTC is BeginDate plus 5
            // hours and the XML offset is 300. ExpPubDetails rows on the same topic are
            // deactivated first, and the new row is also inserted inactive.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON

DECLARE @ExpPubDetailsId UNIQUEIDENTIFIER = '8809CAFD-166D-4738-8EA4-FA921D4BC807'
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'
DECLARE @IEViewId UNIQUEIDENTIFIER = '16E656B6-0D75-40B1-B8FE-FBA527EDCE19'
DECLARE @IENameId UNIQUEIDENTIFIER = '368DE989-EF5F-4B6A-9FB0-7B64283DEB23'
DECLARE @IEFileDefinitionId UNIQUEIDENTIFIER = 'D99ACE02-2AC9-4CA6-B2BE-A77F131603FE'
DECLARE @IEFileGroupId UNIQUEIDENTIFIER = '10910848-033D-448C-8557-11F3417564BD'
DECLARE @IELineDefinitionId UNIQUEIDENTIFIER = 'DE9E2C99-D438-4863-87AB-AEAAB270EE90'
DECLARE @ExpPubScheduleId UNIQUEIDENTIFIER = '575F241E-F640-43BB-AC56-554D9FE9D881'
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = '48279F23-746C-4F60-8A34-7B62052AC2E8'
DECLARE @NotificationCriteriaId_Deleted UNIQUEIDENTIFIER = '7ECD9B1D-93D3-475B-A2D5-10B014E7ED33'
DECLARE @ExpPubTopicId UNIQUEIDENTIFIER = '62A3E4C1-D207-4A2D-8DC4-DC2647B946BB'
--------- Clean-up
-- Related tables

DELETE FROM ExpPubCompleted WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubQueue WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubError WHERE ExpPubDetailsId = @ExpPubDetailsId
-- Tables impacted by this script
DELETE FROM EmailNotificationCondition WHERE NotificationCriteriaId = @NotificationCriteriaId_Deleted
DELETE FROM EmailNotification WHERE EmailNotificationId = @EmailNotificationId
DELETE FROM ExpPubSchedule WHERE ExpPubScheduleID = @ExpPubScheduleId
DELETE FROM ExpPubDetails WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM IEColumnDefinition WHERE IENameId = @IENameId
DELETE FROM IELineDefinition WHERE IENameId = @IENameId
DELETE FROM IEFileGroups WHERE IENameId = @IENameId
DELETE FROM IEFileDefinitions WHERE IENameId = @IENameId
DELETE FROM IEName WHERE IENameId = @IENameId
DELETE FROM IEView WHERE IEViewId = @IEViewId

-- Export View section in System Manager
INSERT INTO IEView
(
    IEViewId, 
    Name, 
    Description, 
    ViewName, 
    CreatedOn, 
    CreatedBy, 
    UpdatedOn, 
    UpdatedBy, 
    Deleted
) 
SELECT
    @IEViewId as IEViewId, 
    'Projectplace Task Delete View' as Name, 
    'Delete activities in Projectplace' as Description, 
    'ExportProjectPlaceExpPubTaskDelete' as ViewName, 
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy, 
    GETDATE() as UpdatedOn, 
    @AdminId as UpdatedBy, 
    0x0 as Deleted

-- Export Definition in System Manager / Category
IF NOT EXISTS (SELECT IECategoryId FROM IECategory WITH (NOLOCK) WHERE IECategoryId = @IECategoryId)
BEGIN
INSERT INTO IECategory
(
    IECategoryId, 
    Name, 
    Description, 
    Import, 
    CreatedOn, 
    CreatedBy, 
    UpdatedOn, 
    UpdatedBy, 
    Deleted
) 
SELECT
    @IECategoryId, 
    'Projectplace' as Name, 
    '' as Description, 
    0 as Import, 
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy, 
    GETDATE() as UpdatedOn, 
    @AdminId as UpdatedBy, 
    0x0 as Deleted
END
-- Export Definition in System Manager / Export Name
INSERT INTO IEName
(
    IECategoryId, 
    IENameId, 
    Name, 
    Description, 
    System, 
    BatchRequired, 
    CreatedOn, 
    CreatedBy, 
    UpdatedOn, 
    UpdatedBy, 
    Deleted
)
SELECT
    @IECategoryId, 
    @IENameId, 
    'Projectplace Task Delete Export' as Name, 
    '' as Description, 
    0x0 as System, 
    0x0 as BatchRequired, 
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy, 
    GETDATE() as UpdatedOn, 
    @AdminId as UpdatedBy, 
    0x0 as Deleted

-- Export Definition in System Manager / File Definition
DECLARE @MaxFileOrder numeric(3,0)
SELECT @MaxFileOrder = ISNULL(MAX(FileOrder), 0) FROM IEFileDefinitions WITH (NOLOCK) WHERE IENameId = @IENameId

INSERT INTO IEFileDefinitions
(
    IECategoryId, 
    IENameId, 
    IEFileDefinitionId, 
    Name, 
    Description, 
    DefaultFileName,	 
    FileOrder, 
    ColumnDelimiter, 
    StringDelimiter,
    CreatedOn, 
    CreatedBy
) 
SELECT
    @IECategoryId,
    @IENameId, 
    @IEFileDefinitionId, 
    'Projectplace Task Delete File Definition' as Name, 
    '' as Description, 
    'projectplacetaskdelete.json' as DefaultFileName,	 
    @MaxFileOrder + 1 as FileOrder, 
    ',' as ColumnDelimiter, 
    '' as StringDelimiter,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy

-- Export Definition in System Manager / Group
DECLARE @MaxGroupOrder numeric(3,0)
SELECT @MaxGroupOrder = ISNULL(MAX(GroupOrder), 0) FROM IEFileGroups WITH (NOLOCK) WHERE IEFileDefinitionId = @IEFileDefinitionId

INSERT INTO IEFileGroups
(
    IECategoryId, 
    IENameId, 
    IEFileDefinitionId, 
    IEFileGroupId, 
    Name, 
    Description, 
    IEViewId, 
    GroupOrder, 
    SelectionFormula, 
    BreakOn,
    CreatedOn, 
    CreatedBy
)
SELECT
    @IECategoryId,
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    'Projectplace Task Delete Group' as Name, 
    '' as Description, 
    @IEViewId, 
    @MaxGroupOrder + 1 as GroupOrder, 
    'ORDER BY ProjectId, TaskId' as SelectionFormula, 
    NULL as BreakOn,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy

-- Export Definition in System Manager / Line
DECLARE @MaxLineOrder numeric(3,0)
SELECT @MaxLineOrder = ISNULL(MAX(LineOrder), 0) FROM IELineDefinition WITH (NOLOCK) WHERE IEFileGroupId = @IEFileGroupId

INSERT INTO IELineDefinition 
(
    IECategoryId, 
    IENameId, 
    IEFileDefinitionId, 
    IEFileGroupId, 
    IELineDefinitionId, 
    Name, 
    Description, 
    LineOrder,
    CreatedOn, 
    CreatedBy
) 
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    'Projectplace Task Delete Line' as Name, 
    '' as Description, 
    @MaxLineOrder + 1 as LineOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy

-- Export Definition in System Manager / Column
DECLARE @MaxColumnOrder numeric(3,0)
SELECT @MaxColumnOrder = ISNULL(MAX(ColumnOrder), 0) FROM IEColumnDefinition WITH (NOLOCK) WHERE IELineDefinitionId = @IELineDefinitionId

INSERT INTO IEColumnDefinition
(
    IECategoryId, 
    IENameId, 
    IEFileDefinitionId, 
    IEFileGroupId, 
    IELineDefinitionId, 
    IEColumnDefinitionId, 
    UserName, 
    UserDescription, 
    ColumnName, 
    IEFormatDefinitionId, 
    ColumnConstant, 
    ColumnFormula, 
    ColumnOrder,
    CreatedOn, 
    CreatedBy
)
-- ProjectId
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectId' as UserName, 
    '' as UserDescription, 
    'ProjectId' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 1 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- PPWorkspaceId
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'PPWorkspaceId' as UserName, 
    '' as UserDescription, 
    'PPWorkspaceId' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 2 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- Taskid
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'Taskid' as UserName, 
    '' as UserDescription, 
    'Taskid' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 3 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- PPActivityId
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'PPActivityId' as UserName, 
    '' as UserDescription, 
    'PPActivityId' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 4 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy

--Event Notification Setup
INSERT INTO EmailNotification
(
    EmailNotificationId,
    EmailTemplateId,
    [Name],
    [Description],
    ConditionBySQL,
    SQLCondition,
    Active,
    FromEmail,
    CreatedBy,
    CreatedOn,
    Expression,
    DisplayExpression,
    ExpPub,
    Entity
)
SELECT
    @EmailNotificationId AS EmailNotificationId,
    '00000000-0000-0000-0000-000000000000' AS EmailTemplateId,
    'Task Delete for Projectplace' AS [Name],
    'Notification used for tasks that are deleted that are being sent to Projectplace' AS [Description],
    1 AS ConditionBySQL,
    'SELECT CASE WHEN count (*)  >= 1 THEN 1 ELSE 0 END  FROM Tasks ta WITH (NOLOCK) INNER JOIN Project p WITH (NOLOCK) ON ta.ProjectId = p.ProjectId WHERE ta.TaskId  =  @EntityId  AND ISNULL(p.PPWorkspaceId, '''') <> '''' AND ISNULL(ta.PPActivityId, '''') <> '''' AND ta.Draft = 0x0 AND p.SyncProjectPlace = 0x1 AND ta.Deleted = 0x1' AS SQLCondition,
    0x1 AS Active,
    '' AS FromEmail,
    @AdminId AS CreatedBy,
    Getdate() AS CreatedOn,
    '7ecd9b1d-93d3-475b-a2d5-10b014e7ed33' AS Expression,
    'Deleted' AS DisplayExpression,
    0x1 AS ExpPub,
    'Task' AS Entity

INSERT INTO EmailNotificationCondition
(        
    NotificationCriteriaId,
    EmailNotificationId,
    Entity,
    Field,
    Expression,
    FieldType,
    Condition,
    ThresholdBooleanValue,
    UsedInExpression,
    CreatedBy,
    CreatedOn
)                
SELECT
    @NotificationCriteriaId_Deleted AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Task' AS Entity,
    'Deleted' AS Field,
    'Deleted' AS Expression,
    5 AS FieldType,
    'EQL' AS Condition,
    1 AS ThresholdBooleanValue,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn

-- Export Publishing Setup in System Manager
UPDATE ExpPubDetails
SET
    Active = 0x0
WHERE
    ExpPubTopicID = @ExpPubTopicId --obnenix.pp.taskdelete


INSERT INTO ExpPubDetails
(
    ExpPubDetailsId,
    Description,
    Name,
    IENameId,
    Active,
    ExportType,
    ExpPubTopicId,
    Deleted,
    SendNonDataFile,
    EmailNotificationId,
    ConfigId
)
SELECT
    @ExpPubDetailsId,
    '' as Description,
    'Projectplace Task Delete' as Name,
    @IENameId,
    0x0 as Active,
    'E' as ExportType, -- B Batch / E Event
    @ExpPubTopicId as ExpPubTopicId,
    0x0 as Deleted,
    0x0 as SendNonDataFile,
    @EmailNotificationId as EmailNotificationId,
    'cp2projectplace_taskdelete.xml' as ConfigId

DECLARE @BeginDate datetime,
        @NextRunDateUTC datetime,
        @StartdateInXml varchar(19),
        @OffsetInXml varchar(5)

SET @BeginDate = DATEADD(day, 1, GETDATE()) -- 1 day after the execution date
SET @NextRunDateUTC = DATEADD(hour, -1 * (SELECT UTCOffset FROM TimeZone WITH(NOLOCK) WHERE Code = 'EST'), @BeginDate) -- BeginDate converted to UTC
SET @StartdateInXml = CONVERT(varchar(19), @NextRunDateUTC, 20)
SET @OffsetInXml = CAST((SELECT UTCOffset * 60 * -1 FROM TimeZone WITH(NOLOCK) WHERE Code = 'EST') as int)

INSERT INTO ExpPubSchedule
(
    ExpPubScheduleId,
    ExpPubDetailsId,
    BeginDate,
    NextRunDateUTC,
    RecurrenceCode,
    XMLRecurrence,
    Timezone,
    CreatedBy,
    UpdatedBy,
    UpdatedOnUTC,
    CreatedOnUTC,
    Deleted,
    AppliedDST
)
SELECT
    @ExpPubScheduleId, 
    @ExpPubDetailsId, 
    @BeginDate as BeginDate, 
    @NextRunDateUTC as NextRunDateUTC, 
    'DLY' as RecurranceCode, 
    '<exppubschedule startdate=""' + @StartdateInXml + '"" Starttime=""01:15:00"" recurrence=""DLY"" offset=""' + @OffsetInXml + '""><options days=""1"" weekday=""0"" repeat=""1"" repeatvalue=""5"" repeatunit=""M"" /></exppubschedule>' as XMLRecurrence, 
    'EST' as TimeZone, 
    @Adminid as CreatedBy,
    @Adminid as UpdatedBy, 
    GETUTCDATE() as CreatedOnUTC, 
    GETUTCDATE() as UpdatedOnUTC,
    0x0 as Deleted,
    (SELECT DSActive FROM TimeZone WITH(NOLOCK) WHERE Code = 'EST') as AppliedDST

SET NOCOUNT OFF
");
        }
    }
}
