/*
 * Inserts one CPMetadata row for the Project entity's MSPLinked field, stamped with a fixed
 * creator id and the current time; Down throws.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(2021_10_29_14_41_13_970)]
    public class m20211029144113970CPScript_CP1638465791 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The SELECT values match the column list by position. FieldFormat is 5, ResetWF and
            // RowsNumber are 1, BOName is ProjectEntity, and TableName, ColumnName and
            // BOPropertyName are empty strings. To change a value, count its position in both
            // lists.
            this.Execute.Sql(@"
DECLARE @CurrentDate datetime = GETDATE(), @CreatedBy uniqueidentifier = 'B4059754-D32C-11D2-9AE7-006008A4D883';

INSERT INTO CPMetadata(
    Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
    TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat,
    Hidden, MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName,
    MetadataType, Format, ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)

SELECT
    'Project', 'MSPLinked', 0, 0, 0, 0, 0.0000, 0.0000, 0,
    '', '', 0, 0, @CreatedBy, @CurrentDate, NULL, NULL, 5,
    0, 0, 0, 1, 0, 0, 1, 'ProjectEntity', '',
    0, NULL, NULL, NULL, 0;");
        }
    }
}
