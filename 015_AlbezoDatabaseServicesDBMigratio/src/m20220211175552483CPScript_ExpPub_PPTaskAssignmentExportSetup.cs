/*
 * Sets up an export of task assignment data as one FluentMigrator migration, whose Up runs a
 * single T-SQL batch. The batch first deletes the rows it owns, found by fixed ids. It then
 * rebuilds the export chain of view, name, file definition, group, line and ten column
 * definitions. It adds a TaskAssignment notification with a stored SQL condition and links both
 * the export and the notification to a publishing details row and its schedule. The category and
 * topic rows are inserted only when absent and are never deleted. Every details row on the topic,
 * including the new one, is left inactive.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Tags let a FluentMigrator runner that is started with a tag filter include or skip this
    /// migration. The Migration number is the version the runner sorts migrations by and records in
    /// its version table once applied. It has to stay unique among migrations and unchanged after
    /// it has run on any database; otherwise the runner would treat it as a new version and run the
    /// whole delete-and-recreate batch again.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220211175552483)]
    public class m20220211175552483CPScript_ExpPub_PPTaskAssignmentExportSetup : Migration
    {
        /// <summary>
        /// Down is the step the runner calls when rolling back past this version. It holds no
        /// reverse script, so nothing here restores the rows Up deleted or removes the view, name,
        /// notification, details and schedule rows it inserted.
        /// </summary>
        public override void Down()
        {
            // Throwing NotImplementedException makes any down run that reaches this version fail
            // at this point, so that run does not roll back the versions below it.
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Up only queues the SQL expression; FluentMigrator executes it when the migration is
        /// applied, not when Up returns. Inside the batch, child rows are deleted before the
        /// details, name and view rows whose ids they carry: completed, queued and error entries,
        /// the schedule, and the column, line, group and file rows. Each order value is
        /// ISNULL(MAX(...), 0) plus n. The file definitions for this IENameId were just deleted, so
        /// MAX is NULL and FileOrder becomes 1. With no prior columns on the line, the ten columns
        /// get ColumnOrder 1 through 10, each with a fresh NEWID.
        /// </summary>
        public override void Up()
        {
            // In the C# verbatim string, each doubled double quote becomes one quote in the
            // schedule XML. In the SQL, doubled single quotes put single quotes into SQLCondition.
            // The stored query returns 1 when a non-deleted task assignment with id @EntityId sits
            // on a non-deleted project with status 'A', the sync flag set and a non-empty
            // PPWorkspaceId, and 0 otherwise. BeginDate is one day after the run. For an EST
            // UTCOffset of -5, NextRunDateUTC is BeginDate plus 5 hours and the XML offset is 300.
            // With no EST row, those subqueries yield NULL.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON

DECLARE @ExpPubDetailsId UNIQUEIDENTIFIER = '3AD03049-D68D-423C-93C7-AAD3B57A7F35'
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'--
DECLARE @IEViewId UNIQUEIDENTIFIER = '162BAD70-2759-4BAB-849B-F30A1A12104C'
DECLARE @IENameId UNIQUEIDENTIFIER = '56711AE7-249A-40ED-8305-E1316E046F37'
DECLARE @IEFileDefinitionId UNIQUEIDENTIFIER = '2A3D74F8-9376-46F2-B647-6EE77B043ECB'
DECLARE @IEFileGroupId UNIQUEIDENTIFIER = 'AEF80A8F-2135-4DA1-B29D-758ED3BC924B'
DECLARE @IELineDefinitionId UNIQUEIDENTIFIER = '9964D51A-DF54-42FA-8907-71ECD82593EF'
DECLARE @ExpPubScheduleId UNIQUEIDENTIFIER = 'BC07A9FE-95C8-42C2-9CB7-4172DBA74207'
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = '182C47D4-DD8A-4E1D-827B-E381592CE007'
DECLARE @NotificationCriteriaId_Resource UNIQUEIDENTIFIER = 'D5DB236A-D139-44BF-AE06-59F259A4B33B'
DECLARE @ExpPubTopicId UNIQUEIDENTIFIER = 'A910EEF4-0A8C-4ABB-B304-DB8E6B93D271'

--------- Clean-up
-- Related tables

DELETE FROM ExpPubCompleted WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubQueue WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM ExpPubError WHERE ExpPubDetailsId = @ExpPubDetailsId
-- Tables impacted by this script
DELETE FROM EmailNotificationCondition WHERE NotificationCriteriaId = @NotificationCriteriaId_Resource
DELETE FROM ExpPubSchedule WHERE ExpPubScheduleID = @ExpPubScheduleId
DELETE FROM ExpPubDetails WHERE ExpPubDetailsId = @ExpPubDetailsId
DELETE FROM EmailNotification WHERE EmailNotificationId = @EmailNotificationId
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
    'Projectplace Task Assignment View' as Name, 
    'Update workspaces in Projectplace' as Description, 
    'ExportProjectPlaceExpPubTaskAssignment' as ViewName, 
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
    'Projectplace Task Assignment Export' as Name, 
    'Triggered by Task Assignment creation or update but sends an export identical to project update to capture the project assignment changes to Projectplace' as Description, 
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
    'Projectplace Task Assignment File Definition' as Name, 
    '' as Description, 
    'projectplacetaskassignment.json' as DefaultFileName,	 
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
    'Projectplace Task Assignment Group' as Name, 
    '' as Description, 
    @IEViewId, 
    @MaxGroupOrder + 1 as GroupOrder, 
    'ORDER BY ProjectName' as SelectionFormula, 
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
    'Projectplace Task Assignment Line' as Name, 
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
    @MaxColumnOrder + 10 as ColumnOrder,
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
    'Task Assignment for Projectplace' AS [Name],
    'Notification used for Task assignment fields that are updated that are being sent to Projectplace' AS [Description],
    1 AS ConditionBySQL,
    'SELECT CASE WHEN count (*) >= 1 THEN 1 ELSE 0 END FROM TaskAssignment tass WITH (NOLOCK) INNER JOIN Project p WITH (NOLOCK) ON tass.ProjectId = p.ProjectId AND tass.Deleted = 0x0 WHERE tass.TaskAssignmentId = @EntityId AND p.ProjectStatus = ''A''  AND p.Deleted = 0x0 AND p.SyncProjectPlace = 0x1 AND ISNULL(p.PPWorkspaceId, '''') <> ''''' AS SQLCondition,
    0x1 AS Active,
    '' AS FromEmail,
    @AdminId AS CreatedBy,
    Getdate() AS CreatedOn,
    @NotificationCriteriaId_Resource AS Expression,
    'Resource' AS DisplayExpression,
    0x1 AS ExpPub,
    'TaskAssignment' AS Entity
--UpdatedOn
INSERT INTO EmailNotificationCondition
(        
    NotificationCriteriaId,
    EmailNotificationId,
    Entity,
    Field,
    Expression,
    FieldType,    
    UsedInExpression,
    CreatedBy,
    CreatedOn
)                
SELECT
    @NotificationCriteriaId_Resource AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'TaskAssignment' AS Entity,
    'Resource' AS Field,
    'Resource' AS Expression,
    1 AS FieldType,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn


-- Export Publishing Setup in System Manager
--Create Task Assignment topic
IF NOT EXISTS(SELECT TOP 1 1 FROM ExpPubTopic WHERE ExpPubTopicID = @ExpPubTopicId)
BEGIN
    INSERT INTO ExpPubTopic(ExpPubTopicId, PageContentId, TopicName, DisplayName)
    VALUES (@ExpPubTopicId, 77222, 'obnenix.pp.taskassignment', 'Projectplace Task Assignment')

END

UPDATE ExpPubDetails
SET
    Active = 0x0
WHERE
    ExpPubTopicID = @ExpPubTopicId --obnenix.pp.taskassignment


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
    'Projectplace Task Assignment' as Name,
    @IENameId,
    0x0 as Active,
    'E' as ExportType, -- B Batch / E Event
    @ExpPubTopicId as ExpPubTopicId,
    0x0 as Deleted,
    0x0 as SendNonDataFile,
    @EmailNotificationId as EmailNotificationId,
    'cp2projectplace_projectupdate.xml' as ConfigId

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
    '<exppubschedule startdate=""' + @StartdateInXml + '"" Starttime=""01:30:00"" recurrence=""DLY"" offset=""' + @OffsetInXml + '""><options days=""1"" weekday=""0"" repeat=""1"" repeatvalue=""5"" repeatunit=""M"" /></exppubschedule>' as XMLRecurrence, 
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
