/*
 * Registers four Task fields in TblColumnDefinition for the '~Tasks' table, keyed by TaskId: an
 * activity link and an activity ID as nvarchar, a completion flag as bit, and a completion date as
 * datetime. Each insert is guarded by IF NOT EXISTS on its fixed ColumnKeyId. A rerun of Up
 * therefore adds only missing rows and leaves existing ones unchanged, including any edited
 * values. All four rows are marked usable for view but not for filter, are not system-mandatory,
 * and have group page content 0.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20211215152236283, TransactionBehavior.Default)]
    public class m20211215152236283CPScript_AddPPTaskFieldsToPW : Migration
    {
        /// <summary>
        /// Throwing blocks any rollback past this version, and the registered column rows stay in
        /// place.
        /// </summary>
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // ControlType tracks ColumnType across the four rows: 1 for both nvarchar fields, 2
            // for the bit field and 3 for the datetime field.
            Execute.Sql(@"
--PPActivityLink
IF NOT EXISTS (SELECT Top 1 1 FROM TblColumnDefinition WHERE ColumnKeyId = '8DA9C91F-0054-406B-9D85-4A5EFEF35880')
BEGIN
    INSERT INTO TblColumnDefinition (ColumnKeyId, Entity, TableName, TableKey, ColumnName, ColumnType, UseForFilter, UseForView, AliasName, ControlType,
        GroupPageContentId, SystemMandatory, IncludeKVPInAttribute)
    SELECT 
    '8DA9C91F-0054-406B-9D85-4A5EFEF35880' As ColumnKeyId,
    'Task' As Entity,
    '~Tasks' As TableName,
    'TaskId' As TableKey,
    'PPActivityLink' As ColumnName,
    'nvarchar' As ColumnType,
    0x0 As UseforFilter,
    0x1 As UseForView,
    'PPActivityLink' As AliasName,
    1 As ControlType,
    0 As GroupPageContentId,
    0x0 As SystemMandatory,
    0x0 As IncludeKVPInAttribute
END

--PPActivityId
IF NOT EXISTS (SELECT Top 1 1 FROM TblColumnDefinition WHERE ColumnKeyId = 'CD6DED66-8095-4152-8882-12D664AE49E5')
BEGIN
    INSERT INTO TblColumnDefinition (ColumnKeyId, Entity, TableName, TableKey, ColumnName, ColumnType, UseForFilter, UseForView, AliasName, ControlType,
        GroupPageContentId, SystemMandatory, IncludeKVPInAttribute)
    SELECT 
    'CD6DED66-8095-4152-8882-12D664AE49E5' As ColumnKeyId,
    'Task' As Entity,
    '~Tasks' As TableName,
    'TaskId' As TableKey,
    'PPActivityId' As ColumnName,
    'nvarchar' As ColumnType,
    0x0 As UseforFilter,
    0x1 As UseForView,
    'PPActivityId' As AliasName,
    1 As ControlType,
    0 As GroupPageContentId,
    0x0 As SystemMandatory,
    0x0 As IncludeKVPInAttribute
END

--IsPPActivityComplete
IF NOT EXISTS (SELECT Top 1 1 FROM TblColumnDefinition WHERE ColumnKeyId = '922EF931-5160-4FA3-B98A-D3EE02A013EE')
BEGIN
    INSERT INTO TblColumnDefinition (ColumnKeyId, Entity, TableName, TableKey, ColumnName, ColumnType, UseForFilter, UseForView, AliasName, ControlType,
        GroupPageContentId, SystemMandatory, IncludeKVPInAttribute)
    SELECT 
    '922EF931-5160-4FA3-B98A-D3EE02A013EE' As ColumnKeyId,
    'Task' As Entity,
    '~Tasks' As TableName,
    'TaskId' As TableKey,
    'IsPPActivityComplete' As ColumnName,
    'bit' As ColumnType,
    0x0 As UseforFilter,
    0x1 As UseForView,
    'IsPPActivityComplete' As AliasName,
    2 As ControlType,
    0 As GroupPageContentId,
    0x0 As SystemMandatory,
    0x0 As IncludeKVPInAttribute
END

--PPActivityCompletionDate
IF NOT EXISTS (SELECT Top 1 1 FROM TblColumnDefinition WHERE ColumnKeyId = 'E522CF7A-1F4E-40AA-849B-76AF4BFC504E')
BEGIN
    INSERT INTO TblColumnDefinition (ColumnKeyId, Entity, TableName, TableKey, ColumnName, ColumnType, UseForFilter, UseForView, AliasName, ControlType,
        GroupPageContentId, SystemMandatory, IncludeKVPInAttribute)
    SELECT 
    'E522CF7A-1F4E-40AA-849B-76AF4BFC504E' As ColumnKeyId,
    'Task' As Entity,
    '~Tasks' As TableName,
    'TaskId' As TableKey,
    'PPActivityCompletionDate' As ColumnName,
    'datetime' As ColumnType,
    0x0 As UseforFilter,
    0x1 As UseForView,
    'PPActivityCompletionDate' As AliasName,
    3 As ControlType,
    0 As GroupPageContentId,
    0x0 As SystemMandatory,
    0x0 As IncludeKVPInAttribute
END
");
        }
    }
}
