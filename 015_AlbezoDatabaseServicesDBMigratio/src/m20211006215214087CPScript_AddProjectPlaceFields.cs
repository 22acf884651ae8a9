/*
 * Adds new columns to ServerSettings, Project and Tasks and registers matching field rows in
 * CPMetadata, all from one raw SQL batch that FluentMigrator runs. Up sends the whole script
 * through Execute.Sql. Every ALTER and every INSERT sits behind its own IF NOT EXISTS guard, so a
 * rerun against a database that already has some or all of the pieces only adds what is absent.
 * The script handles the ServerSettings and Project columns and their metadata rows first, then
 * the Tasks columns and their rows. Down throws, so the changes only go one way.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// The CPScript tag lets a runner set up with tag filters include or skip this migration.
    /// FluentMigrator applies migrations in ascending version order and records each applied
    /// version, so this one runs before the two CPCode migrations that follow and is not rerun once
    /// recorded. TransactionBehavior.Default leaves transaction handling to the runner's default
    /// mode.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211006215214087, TransactionBehavior.Default)]
    public class m20211006215214087CPScript_AddProjectPlaceFields : Migration
    {
        /// <summary>
        /// A rollback that reaches this version calls Down and gets NotImplementedException, which
        /// stops the rollback at this migration.
        /// </summary>
        public override void Down()
        {
            // Nothing here drops the added columns or their defaults, and nothing deletes the
            // CPMetadata rows that Up inserted.
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Each metadata guard matches on Entity plus Field only, so a row that is already present
        /// with other settings is kept as it is and never updated. Editing a value in these INSERTs
        /// changes nothing on databases that already have the row. Entity uses 'Task' while the
        /// table is 'Tasks'. The Project rows leave TableName and ColumnName empty while the Task
        /// rows fill them, so lookups must use the exact strings written here. Of the seven
        /// metadata rows, SyncProjectPlace alone has NotEditable 0, and every row has Hidden 1.
        /// </summary>
        public override void Up()
        {
            // Column guards check INFORMATION_SCHEMA.COLUMNS by table name and column name, so a
            // column that already exists is skipped rather than altered to match the type given
            // here. The BIT columns are NOT NULL DEFAULT 0, which lets SQL Server add them to
            // tables that already hold rows by filling each existing row with 0. For example,
            // every current Project gets SyncProjectPlace = 0 and every Tasks row gets
            // IsPPActivityComplete = 0. Each VALUES list is positional against its 32-column list,
            // so adding or removing a column means editing both lists at the same position.
            Execute.Sql(@"
-- ServerSettings EnableProjectPlaceSync
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'ServerSettings' AND COLUMN_NAME = 'EnableProjectPlaceSync')
    BEGIN
      ALTER TABLE ServerSettings
        ADD EnableProjectPlaceSync BIT NOT NULL DEFAULT 0
    END;

--Project SyncProjectPlace
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Project' AND COLUMN_NAME = 'SyncProjectPlace')
    BEGIN
        ALTER TABLE Project
        ADD SyncProjectPlace BIT NOT NULL DEFAULT 0;
    END;

--Project PPWorkspaceId
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Project' AND COLUMN_NAME = 'PPWorkspaceId')
    BEGIN
        ALTER TABLE Project
        ADD PPWorkspaceId VARCHAR(36) NULL;        
    END;

--Project PPWorkspaceLink
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Project' AND COLUMN_NAME = 'PPWorkspaceLink')
    BEGIN
        ALTER TABLE Project        
        ADD PPWorkspaceLink VARCHAR(2048) NULL;
    END;

--CPMetadata SyncProjectPlace
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Project' AND Field = 'SyncProjectPlace')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Project', 'SyncProjectPlace', 0, 0, 0, 0, 0.0000, 0.0000, 0, '', '', 0, 77187, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-10-06T23:50:52.100', NULL, NULL, 5, 1, 0, 0, 0, 0, 0, 1, 'ProjectEntity', 'SyncProjectPlace', 0, NULL, NULL,
            NULL, 0)        
   END

--CPMetadata PPWorkspaceId
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Project' AND Field = 'PPWorkspaceId')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Project', 'PPWorkspaceId', 0, 0, 1, 0, 0.0000, 0.0000, 0, '', '', 0, 0, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-10-06T23:50:52.100', NULL, NULL, 2, 1, 0, 0, 0, 0, 0, 1, 'ProjectEntity', 'PPWorkspaceId', 0, NULL, NULL,
            NULL, 0)        
   END

--CPMetadata PPWorkspaceLink
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Project' AND Field = 'PPWorkspaceLink')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Project', 'PPWorkspaceLink', 0, 0, 1, 0, 0.0000, 0.0000, 0, '', '', 0, 77212, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-10-06T23:50:52.100', NULL, NULL, 2, 1, 0, 0, 0, 0, 0, 1, 'ProjectEntity', 'PPWorkspaceLink', 0, NULL, NULL,
            NULL, 0)        
   END

---Task
--Task PPActivityId
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Tasks' AND COLUMN_NAME = 'PPActivityId')
    BEGIN
        ALTER TABLE Tasks
        ADD PPActivityId VARCHAR(36) NULL;
    END;

--Task PPActivityLink
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Tasks' AND COLUMN_NAME = 'PPActivityLink')
    BEGIN
        ALTER TABLE Tasks
        ADD PPActivityLink VARCHAR(2048) NULL;        
    END;

--Task IsPPActivityComplete
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Tasks' AND COLUMN_NAME = 'IsPPActivityComplete')
    BEGIN
        ALTER TABLE Tasks        
        ADD IsPPActivityComplete BIT NOT NULL DEFAULT 0;
    END;
--Task PPActivityCompletionDate
IF NOT EXISTS (SELECT TOP 1 1 FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = 'Tasks' AND COLUMN_NAME = 'PPActivityCompletionDate')
    BEGIN
        ALTER TABLE Tasks
        ADD PPActivityCompletionDate DateTime NULL;        
    END;

--CPMetadata PPActivityId
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Task' AND Field = 'PPActivityId')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Task', 'PPActivityId', 0, 0, 1, 0, 0.0000, 0.0000, 0, 'Tasks', 'PPActivityId', 0, 77213, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-11-30T23:50:52.100', NULL, NULL, 2, 1, 0, 0, 0, 0, 0, 1, 'TaskEntity', 'PPActivityId', 0, NULL, NULL,
            NULL, 0)        
   END

--CPMetadata PPActivityLink
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Task' AND Field = 'PPActivityLink')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Task', 'PPActivityLink', 0, 0, 1, 0, 0.0000, 0.0000, 0, 'Tasks', 'PPActivityLink', 0, 77214, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-11-30T23:50:52.100', NULL, NULL, 2, 1, 0, 0, 0, 0, 0, 1, 'TaskEntity', 'PPActivityLink', 0, NULL, NULL,
            NULL, 0)        
   END

--CPMetadata IsPPActivityComplete
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Task' AND Field = 'IsPPActivityComplete')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Task', 'IsPPActivityComplete', 0, 0,1, 0, 0.0000, 0.0000, 0, 'Tasks', 'IsPPActivityComplete', 0, 77215, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-11-30T23:50:52.100', NULL, NULL, 5, 1, 0, 0, 0, 0, 0, 1, 'TaskEntity', 'IsPPActivityComplete', 0, NULL, NULL,
            NULL, 0)        
   END

--CPMetadata PPActivityCompletionDate
IF NOT EXISTS (SELECT TOP 1 1 FROM CPMetadata WITH (NOLOCK)
                   WHERE Entity = 'Task' AND Field = 'PPActivityCompletionDate')
    BEGIN
        INSERT INTO CPMetadata(Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
            TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat, [Hidden],
            MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName, MetadataType,
            [Format], ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)
        VALUES ('Task', 'PPActivityCompletionDate', 0, 0, 1, 0, 0.0000, 0.0000, 0, 'Tasks', 'PPActivityCompletionDate', 0, 77216, 'B4059754-D32C-11D2-9AE7-006008A4D883',
            '2021-11-30T23:50:52.100', NULL, NULL, 4, 1, 0, 0, 0, 0, 0, 1, 'TaskEntity', 'PPActivityCompletionDate', 0, NULL, NULL,
            NULL, 0)        
   END
");
        }
    }
}
