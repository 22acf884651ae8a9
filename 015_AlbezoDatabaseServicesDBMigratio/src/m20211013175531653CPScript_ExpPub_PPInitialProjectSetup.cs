/*
 * Registers a database migration whose upgrade runs one SQL batch that rebuilds, under fixed GUID
 * keys, the setup for an event-driven project export. That setup is an export view, its category
 * (added only when absent), an export name with one file, group and line and 21 ordered columns,
 * an email notification with two field-change conditions, an export-publishing record and a daily
 * schedule. The batch first deletes every row it is about to insert, plus queue, error and
 * completed rows tied to the same export details. Rerunning it therefore replaces those rows
 * rather than duplicating them, and hand edits under these keys are overwritten.
 */
namespace Albezo.DatabaseServices.DBMigrations
{
    using FluentMigrator;

    /// <summary>
    /// FluentMigrator applies migrations in ascending order of this version number and records each
    /// one once applied, so Up runs once per database. The tag lets a runner that is configured
    /// with tags include or skip this migration together with others carrying the same tag.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211013175531653)]
    public class m20211013175531653CPScript_ExpPub_PPInitialProjectSetup : Migration
    {
        public override void Down()
        {
        }

        /// <summary>
        /// Hands the whole script to Execute.Sql as one expression. T-SQL variables last only for
        /// one batch, and the deletions must run before the inserts that reuse the same keys, so
        /// the statements have to stay in this single batch and in this order.
        /// </summary>
        public override void Up()
        {
            // In this verbatim string a doubled quote becomes one quote in the SQL, which gives
            // the XML attribute quotes, while the doubled single quotes in SQLCondition stay SQL
            // string escapes. Each order value is ISNULL(MAX)+1 under keys the clean-up empties,
            // so with no rows left the file, group and line get 1 and the columns 1 to 21. With an
            // EST UTCOffset of -5, NextRunDateUTC is BeginDate plus 5 hours and the XML offset is
            // 300. With no EST row, NextRunDateUTC and XMLRecurrence both become NULL. Older
            // export details on the same topic are deactivated, and the new row is inserted
            // inactive.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON


DECLARE @ExpPubDetailsId UNIQUEIDENTIFIER = 'CD7EBEF2-524B-4477-91FE-506F9449FEFA'
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'
DECLARE @IEViewId UNIQUEIDENTIFIER = '9BC2567E-D101-47BB-9B58-06C43624D655'
DECLARE @IENameId UNIQUEIDENTIFIER = 'A1286FDA-3C1D-45BD-99AB-26B9DDF293A2'
DECLARE @IEFileDefinitionId UNIQUEIDENTIFIER = 'C05F95FC-AE15-4177-8D8D-04BBEC7D23EA'
DECLARE @IEFileGroupId UNIQUEIDENTIFIER = '22A3498E-E5A8-40B0-98E6-5B59BF37F7EC'
DECLARE @IELineDefinitionId UNIQUEIDENTIFIER = 'AAFB4B6D-0DF4-4F2F-8D39-1EE46FBF6E84'
DECLARE @ExpPubScheduleId UNIQUEIDENTIFIER = '17646148-87FF-42CC-ABFC-670FE2005851'
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = '53026BA9-2AC4-4B76-8636-C28BE023866F'
DECLARE @NotificationCriteriaId_SyncToPP UNIQUEIDENTIFIER = '3097FE22-D378-4500-8721-FC45A340D447'
DECLARE @NotificationCriteriaId_ProjectStatus UNIQUEIDENTIFIER = 'E1AE2444-39A5-41FA-8D20-50EC97E25643'
DECLARE @ExpPubTopicId UNIQUEIDENTIFIER = '79B0F464-2D8B-4F99-B634-663B4C381752'
--------- Clean-up
-- Related tables

DELETE FROM ExpPubCompleted WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubQueue WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubError WHERE ExpPubDetailsId = @ExpPubDetailsId
-- Tables impacted by this script
DELETE FROM EmailNotificationCondition WHERE NotificationCriteriaId IN (@NotificationCriteriaId_SyncToPP,@NotificationCriteriaId_ProjectStatus)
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
    'Projectplace Initial Project View' as Name, 
    'Create workspaces and activity WBS in Projectplace' as Description, 
    'ExportProjectPlaceExpPubProjectInitial' as ViewName, 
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
    'Projectplace Initial Project Export' as Name, 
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
    'Projectplace Initial Project File Definition' as Name, 
    '' as Description, 
    'projectplaceprojectinitial.json' as DefaultFileName,	 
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
    'Projectplace Initial Project Group' as Name, 
    '' as Description, 
    @IEViewId, 
    @MaxGroupOrder + 1 as GroupOrder, 
    'ORDER BY ProjectName, WBS' as SelectionFormula, 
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
    'Projectplace Initial Project Line' as Name, 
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
-- ProjectName
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectName' as UserName, 
    '' as UserDescription, 
    'ProjectName' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 2 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectManager
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectManager' as UserName, 
    '' as UserDescription, 
    'ProjectManager' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 3 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectPlannedStartDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectPlannedStartDate' as UserName, 
    '' as UserDescription, 
    'ProjectPlannedStartDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 4 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectPlannedFinishDate
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectPlannedFinishDate' as UserName, 
    '' as UserDescription, 
    'ProjectPlannedFinishDate' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 5 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectPlannedHours
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectPlannedHours' as UserName, 
    '' as UserDescription, 
    'ProjectPlannedHours' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 6 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectDescription
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectDescription' as UserName, 
    '' as UserDescription, 
    'ProjectDescription' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 7 as ColumnOrder,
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
    @MaxColumnOrder + 8 as ColumnOrder,
    GETDATE() as CreatedOn, 
    @AdminId as CreatedBy
UNION ALL
-- ProjectEntityLink
SELECT
    @IECategoryId, 
    @IENameId, 
    @IEFileDefinitionId, 
    @IEFileGroupId, 
    @IELineDefinitionId, 
    NEWID() as IEColumnDefinitionId, 
    'ProjectEntityLink' as UserName, 
    '' as UserDescription, 
    'ProjectEntityLink' as ColumnName, 
    NULL as IEFormatDefinitionId, 
    NULL as ColumnConstant, 
    NULL, 
    @MaxColumnOrder + 9 as ColumnOrder,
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
    @MaxColumnOrder + 10 as ColumnOrder,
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
    @MaxColumnOrder + 11 as ColumnOrder,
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
    @MaxColumnOrder + 12 as ColumnOrder,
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
    @MaxColumnOrder + 13 as ColumnOrder,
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
    @MaxColumnOrder + 14 as ColumnOrder,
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
    @MaxColumnOrder + 15 as ColumnOrder,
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
    @MaxColumnOrder + 16 as ColumnOrder,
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
    @MaxColumnOrder + 17 as ColumnOrder,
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
    @MaxColumnOrder + 18 as ColumnOrder,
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
    @MaxColumnOrder + 19 as ColumnOrder,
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
    @MaxColumnOrder + 20 as ColumnOrder,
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
    @MaxColumnOrder + 21 as ColumnOrder,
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
    'Send to Projectplace' AS [Name],
    '' AS [Description],
    1 AS ConditionBySQL,
    'SELECT CASE WHEN count (*) >= 1 THEN 1 ELSE 0 END FROM Project p WITH (NOLOCK) WHERE p.ProjectId = @EntityId AND p.ProjectStatus = ''A'' AND p.SyncProjectPlace = 0x1 AND p.Deleted = 0x0' AS SQLCondition,
    0x1 AS Active,
    '' AS FromEmail,
    @AdminId AS CreatedBy,
    Getdate() AS CreatedOn,
    '3097fe22-d378-4500-8721-fc45a340d447 | e1ae2444-39a5-41fa-8d20-50ec97e25643' AS Expression,
    'SendToProjectplace OR ProjectStatusActive' AS DisplayExpression,
    0x1 AS ExpPub,
    'Project' AS Entity

INSERT INTO EmailNotificationCondition
(        
    NotificationCriteriaId,
    EmailNotificationId,
    Entity,
    Field,
    Expression,
    FieldType,
    FromBooleanValue,
    ToBooleanValue,
    FromCodeValue,
    ToCodeValue,
    UsedInExpression,
    CreatedBy,
    CreatedOn
)                
SELECT
    @NotificationCriteriaId_SyncToPP AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Project' AS Entity,
    'SyncProjectPlace' AS Field,
    'SendToProjectplace' AS Expression,
    5 AS FieldType,    
    0x0 AS FromBooleanValue,
    0x1 AS ToBooleanValue,
    NULL AS FromCodeValue,
    NULL AS ToCodeValue,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn
UNION ALL
--ProjectStatus
SELECT
    @NotificationCriteriaId_ProjectStatus AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Project' AS Entity,
    'ProjectStatus' AS Field,
    'ProjectStatusActive' AS Expression,
    1 AS FieldType,
    NULL AS FromBooleanValue,
    NULL AS ToBooleanValue,
    'R' AS FromCodeValue,
    'A' AS ToCodeValue,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn

-- Export Publishing Setup in System Manager
UPDATE ExpPubDetails
SET
    Active = 0x0
WHERE
    ExpPubTopicID = @ExpPubTopicId --obnenix.pp.initialproject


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
    'Projectplace Initial Project' as Name,
    @IENameId,
    0x0 as Active,
    'E' as ExportType, -- B Batch / E Event
    @ExpPubTopicId as ExpPubTopicId,
    0x0 as Deleted,
    0x0 as SendNonDataFile,
    @EmailNotificationId as EmailNotificationId,
    'cp2projectplace_projectinitial.xml' as ConfigId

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
