/*
 * Registers a FluentMigrator migration whose Up step runs one T-SQL batch that rebuilds an
 * event-driven export setup for deleted projects. The batch first deletes every row keyed by its
 * fixed identifiers. It then reinserts a view, an export name with its file, group, line and three
 * column definitions, an email notification with one condition, an inactive ExpPubDetails row and
 * a daily schedule. All keys are fixed GUID literals, so running the batch again replaces the same
 * rows instead of adding copies, and manual edits to those rows are lost. The category row is the
 * one record that is kept when it already exists.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// The version number sets where this migration falls among the others, which run in ascending
    /// order, and FluentMigrator records the version once it is applied.
    /// TransactionBehavior.Default lets the runner wrap Up in its usual transaction, so with such a
    /// runner a failure part way through rolls the deletes back along with the inserts. The Tags
    /// attribute lets a runner select this migration by the CPScript tag.
    /// </summary>
    [Migration(20211130010945613, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20211130010945613CPScript_ExpPub_PPProjectDeleteSetup : Migration
    {
        /// <summary>
        /// Down has no body, so rolling back this version runs no SQL and the rows written by Up
        /// stay in place.
        /// </summary>
        public override void Down()
        {
        }

        /// <summary>
        /// Up sends a single batch through Execute.Sql. The deletes start with the child rows:
        /// completed, queued and error rows, then the notification condition before its
        /// notification and the schedule before ExpPubDetails. Next come the column, line, group
        /// and file definitions before IEName, and IEView goes last. The inserts run the other way,
        /// so each row is written after the row whose id it holds. IECategory is never deleted and
        /// is inserted only when no row has its id, so an existing category is left unchanged.
        /// </summary>
        public override void Up()
        {
            // Each order value is ISNULL(MAX(...), 0) + 1. The clean-up has just removed the rows
            // under these identifiers, so MAX is normally NULL, which gives FileOrder 1,
            // GroupOrder 1, LineOrder 1 and ColumnOrder 1, 2 and 3. The UPDATE deactivates every
            // ExpPubDetails row that shares the topic before the new row, also inactive, is
            // inserted. The schedule begins one day after execution. With a UTCOffset of -5 in the
            // EST TimeZone row, NextRunDateUTC is BeginDate plus 5 hours and the XML offset is
            // 300. Each doubled double quote in this verbatim string reaches SQL as a single
            // double quote.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON

DECLARE @ExpPubDetailsId UNIQUEIDENTIFIER = '8D5D2F5A-A3F8-46C5-A114-92313444BB16'
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'--
DECLARE @IEViewId UNIQUEIDENTIFIER = '45C71352-051A-478F-A2C4-CD94340BC2A3'
DECLARE @IENameId UNIQUEIDENTIFIER = 'CA643782-8B8B-4F44-A300-5EA765EE3EB3'
DECLARE @IEFileDefinitionId UNIQUEIDENTIFIER = '99150A98-F2F4-4A6C-AEFD-825EE58D19FD'
DECLARE @IEFileGroupId UNIQUEIDENTIFIER = '87E6963A-2E1D-4B92-9D35-3E6C36E8D4CD'
DECLARE @IELineDefinitionId UNIQUEIDENTIFIER = '3B2D5950-DA0E-42D4-9326-23F5680DFB0B'
DECLARE @ExpPubScheduleId UNIQUEIDENTIFIER = '3188F10A-07A0-45DD-816D-B475669B09DF'
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = 'B573642C-1632-4379-AECC-EDF2C31FD601'
DECLARE @NotificationCriteriaId_Deleted UNIQUEIDENTIFIER = '83fdd246-adc2-47f5-a379-6f6415a99d15'
DECLARE @ExpPubTopicId UNIQUEIDENTIFIER = '20A1257E-F683-4382-AB4B-3A852E73290C'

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
    'Projectplace Project Delete View' as Name, 
    'Delete workspaces in Projectplace' as Description, 
    'ExportProjectPlaceExpPubProjectDelete' as ViewName, 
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
    'Projectplace Project Delete Export' as Name, 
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
    'Projectplace Project Delete File Definition' as Name, 
    '' as Description, 
    'projectplaceprojectdelete.json' as DefaultFileName,	 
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
    'Projectplace Project Delete Group' as Name, 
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
    'Projectplace Project Delete Line' as Name, 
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
    @MaxColumnOrder + 3 as ColumnOrder,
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
    'Project Delete for Projectplace' AS [Name],
    'Notification used for projects that are deleted that are being sent to Projectplace' AS [Description],
    1 AS ConditionBySQL,
    'SELECT CASE WHEN count(*) >= 1 THEN 1 ELSE 0 END FROM Project p WITH (NOLOCK) WHERE p.ProjectId = @EntityId AND p.ProjectStatus = ''A'' AND p.SyncProjectPlace = 0x1 AND p.Deleted = 0x1' AS SQLCondition,
    0x1 AS Active,
    '' AS FromEmail,
    @AdminId AS CreatedBy,
    Getdate() AS CreatedOn,
    '83fdd246-adc2-47f5-a379-6f6415a99d15' AS Expression,
    'Deleted' AS DisplayExpression,
    0x1 AS ExpPub,
    'Project' AS Entity
--Deleted
INSERT INTO EmailNotificationCondition
(        
    NotificationCriteriaId,
    EmailNotificationId,
    Entity,
    Field,
    Expression,
    FromBooleanValue,
    ToBooleanValue,
    FieldType,    
    UsedInExpression,
    CreatedBy,
    CreatedOn
)                
SELECT
    @NotificationCriteriaId_Deleted AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Project' AS Entity,
    'Deleted' AS Field,
    'Deleted' AS Expression,
    0 AS FromBooleanValue,
    1 As ToBooleanValue,
    5 AS FieldType,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn

-- Export Publishing Setup in System Manager
UPDATE ExpPubDetails
SET
    Active = 0x0
WHERE
    ExpPubTopicID = @ExpPubTopicId --obnenix.pp.projectdelete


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
    'Projectplace Project Delete' as Name,
    @IENameId,
    0x0 as Active,
    'E' as ExportType, -- B Batch / E Event
    @ExpPubTopicId as ExpPubTopicId,
    0x0 as Deleted,
    0x0 as SendNonDataFile,
    @EmailNotificationId as EmailNotificationId,
    'cp2projectplace_projectdelete.xml' as ConfigId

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
