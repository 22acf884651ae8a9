/*
 * Registers with FluentMigrator a data migration whose Up sends one T-SQL batch that rebuilds,
 * under fixed ids, an event-driven export that creates tasks in Projectplace. The batch first
 * deletes every row keyed by those ids, then reinserts the view, export name, file, group, line
 * and sixteen column definitions. It then adds an email notification whose stored SQL condition
 * selects qualifying tasks, plus an export-publishing record and a daily schedule. Because the ids
 * are constants and the deletes come first, running the batch again replaces these rows instead of
 * duplicating them, and any manual edits to them are lost.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// The Migration number is the version FluentMigrator sorts on, so this runs after every
    /// migration with a lower number. Once the runner records the version in its version table as
    /// applied, it is not run again, so changing the number makes it look like a new migration. The
    /// Tags attribute lets a runner that is configured with tags select or leave out this migration
    /// together with the others tagged CPScript.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211208013755383)]
    public class m20211208013755383CPScript_ExpPub_PPTaskCreateSetup : Migration
    {
        /// <summary>
        /// The body is empty, so rolling back past this version only removes the version record.
        /// Every row Up wrote stays in place, and so do the earlier ExpPubDetails rows for the same
        /// topic that Up set inactive.
        /// </summary>
        public override void Down()
        {
        }

        /// <summary>
        /// Deletion runs children before parents. The ExpPubCompleted, ExpPubQueue and ExpPubError
        /// rows for the export go before ExpPubDetails, and the column, line, group and file rows
        /// go before IEName and IEView. The IECategory row is never deleted and is inserted only
        /// when missing, so a category shared with other exports survives. Each Max...Order lookup
        /// runs after the deletes. When no other rows share the id, ISNULL turns the null MAX into
        /// 0, so the file, group and line get order 1, and the sixteen columns get orders 1 through
        /// 16 in UNION ALL order.
        /// </summary>
        public override void Up()
        {
            // Inside this verbatim C# string, each doubled double quote becomes one quote, which
            // forms the XML attribute quotes. Each run of four single quotes in SQLCondition is
            // stored as an empty-string literal. The stored condition returns 1 only when task
            // @EntityId is not a draft, has no PPActivityId, and belongs to a project with a
            // non-empty PPWorkspaceId and SyncProjectPlace set. All ExpPubDetails rows for the
            // topic are deactivated, and the new one is also inserted inactive. With a
            // hypothetical EST UTCOffset of -5, a BeginDate of 10:00 gives NextRunDateUTC 15:00
            // and an XML offset of 300. Each INSERT ... SELECT binds values by position, not by
            // alias.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON

DECLARE @ExpPubDetailsId UNIQUEIDENTIFIER = 'E51D85C5-BBA2-45BE-A565-9696A6EFDA7E'
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'
DECLARE @IEViewId UNIQUEIDENTIFIER = 'D44007E4-6EE3-40FC-BFE5-7BBEC06D07B5'
DECLARE @IENameId UNIQUEIDENTIFIER = '2165ECF2-8891-4409-9219-EAA1CB4739D4'
DECLARE @IEFileDefinitionId UNIQUEIDENTIFIER = '1696649E-9FAC-41B7-97BF-E77BA302C456'
DECLARE @IEFileGroupId UNIQUEIDENTIFIER = 'BE37DC34-E16A-4198-8A3A-0BAD14F8616E'
DECLARE @IELineDefinitionId UNIQUEIDENTIFIER = '1C4C7653-9BDE-4EA8-A9CB-084C111DFF0A'
DECLARE @ExpPubScheduleId UNIQUEIDENTIFIER = 'AE5627ED-E1B1-482A-B750-660B296AE0F1'
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = '779CA104-7CDE-4003-83DA-991BA4C38991'
DECLARE @NotificationCriteriaId UNIQUEIDENTIFIER = '6E1B2CF6-7059-49AF-A699-2449C5F0EB6A'
DECLARE @ExpPubTopicId UNIQUEIDENTIFIER = 'A9459D38-D427-44E4-9B33-652360825629'
--------- Clean-up
-- Related tables

DELETE FROM ExpPubCompleted WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubQueue WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubError WHERE ExpPubDetailsId = @ExpPubDetailsId
-- Tables impacted by this script
DELETE FROM EmailNotificationCondition WHERE NotificationCriteriaId = @NotificationCriteriaId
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
    'Projectplace Task Create View' as Name, 
    'Create activities in Projectplace' as Description, 
    'ExportProjectPlaceExpPubTaskCreate' as ViewName, 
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
    'Projectplace Task Create Export' as Name, 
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
    'Projectplace Task Create File Definition' as Name, 
    '' as Description, 
    'projectplacetaskcreate.json' as DefaultFileName,	 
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
    'Projectplace Task Create Group' as Name, 
    '' as Description, 
    @IEViewId, 
    @MaxGroupOrder + 1 as GroupOrder, 
    'ORDER BY ProjectName, SortOrder' as SelectionFormula, 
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
    'Projectplace Task Create Line' as Name, 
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
    @MaxColumnOrder + 1 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectAssignments
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectAssignments' as UserName, 
    '' as UserDescription, 
    'ProjectAssignments' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 2 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskId
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskId' as UserName, 
    '' as UserDescription, 
    'TaskId' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 3 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskName
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskName' as UserName, 
    '' as UserDescription, 
    'TaskName' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 4 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskPlannedStartDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskPlannedStartDate' as UserName, 
    '' as UserDescription, 
    'TaskPlannedStartDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 5 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskPlannedFinishDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskPlannedFinishDate' as UserName, 
    '' as UserDescription, 
    'TaskPlannedFinishDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 6 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskPlannedHours
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskPlannedHours' as UserName, 
    '' as UserDescription, 
    'TaskPlannedHours' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 7 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskActualStartDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskActualStartDate' as UserName, 
    '' as UserDescription, 
    'TaskActualStartDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 8 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskActualFinishDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskActualFinishDate' as UserName, 
    '' as UserDescription, 
    'TaskActualFinishDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 9 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- IsMilestone
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'IsMilestone' as UserName, 
    '' as UserDescription, 
    'IsMilestone' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 10 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ParentTaskId
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ParentTaskId' as UserName, 
    '' as UserDescription, 
    'ParentTaskId' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 11 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- SortOrder
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'SortOrder' as UserName, 
    '' as UserDescription, 
    'SortOrder' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 12 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- TaskDescription
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'TaskDescription' as UserName, 
    '' as UserDescription, 
    'TaskDescription' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 13 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- IsCompleted
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'IsCompleted' as UserName, 
    '' as UserDescription, 
    'IsCompleted' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 14 as ColumnOrder,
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
    @MaxColumnOrder + 15 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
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
    @MaxColumnOrder + 16 as ColumnOrder,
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
    'Task Create for Projectplace' AS [Name],
    'Notification used for tasks that are created after the initial project and wbs have been sent to Projectplace ' AS [Description],
    1 AS ConditionBySQL,
    'SELECT CASE WHEN count(*) >= 1 THEN 1 ELSE 0 END FROM Tasks ta WITH (NOLOCK) INNER JOIN Project p WITH (NOLOCK) ON ta.ProjectId = p.ProjectId WHERE ta.TaskId = @EntityId AND ISNULL(p.PPWorkspaceId, '''') <> '''' AND  ISNULL(ta.PPActivityId, '''') = '''' AND ta.Draft = 0x0 AND p.SyncProjectPlace = 0x1' AS SQLCondition,
    0x1 AS Active,
    '' AS FromEmail,
    @AdminId AS CreatedBy,
    Getdate() AS CreatedOn,
    '6e1b2cf6-7059-49af-a699-2449c5f0eb6a' AS Expression,
    'CreatedBy' AS DisplayExpression,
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
    UsedInExpression,
    CreatedBy,
    CreatedOn
)                
SELECT
    @NotificationCriteriaId AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Task' AS Entity,
    'CreatedBy' AS Field,
    'CreatedBy' AS Expression,
    1 AS FieldType,
    'INN' AS Condition,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn

-- Export Publishing Setup in System Manager
UPDATE ExpPubDetails
SET
    Active = 0x0
WHERE
    ExpPubTopicID = @ExpPubTopicId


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
    'Projectplace Task Create' as Name,
    @IENameId,
    0x0 as Active,
    'E' as ExportType, -- B Batch / E Event
    @ExpPubTopicId as ExpPubTopicId,
    0x0 as Deleted,
    0x0 as SendNonDataFile,
    @EmailNotificationId as EmailNotificationId,
    'cp2projectplace_taskcreate.xml' as ConfigId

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
