/*
 * Inserts one CPMetadata row for the Request entity's CardRelatedRequests card field, with BOName
 * RequestProfile; Down throws, so rollback fails.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(2021_11_04_13_34_18_370)]
    public class m20211104133418370CPScript_CP1639013820 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Uses INSERT ... VALUES for a single row, with values matched to the column list by
            // position. FieldFormat is 0, ResetWF and RowsNumber are 1, and TableName and
            // ColumnName are empty strings. This is the same row shape the Request card migration
            // builds for its other related fields.
            this.Execute.Sql(@"DECLARE @CurrentDate datetime = GETDATE(), @CreatedBy uniqueidentifier = 'B4059754-D32C-11D2-9AE7-006008A4D883'

INSERT INTO CPMetadata
(
	Entity, 
	Field, 
	SystemMandatory, 
	Mandatory, 
	NotEditable, 
	LockedAfterEntry, 
	Minimum, 
	Maximum, 
	DuplicateCheck, 
	TableName, 
	ColumnName, 
	SystemMaximum, 
	PageContentId, 
	CreatedBy, 
	CreatedOn, 
	UpdatedBy, 
	UpdatedOn, 
	FieldFormat, 
	Hidden, 
	MultiSelect, 
	AllowWF, 
	ResetWF, 
	FilteredConditionField, 
	HistoryTracking, 
	RowsNumber, 
	BOName, 
	BOPropertyName, 
	MetadataType, 
	Format, 
	ConditionalFilterFieldName, 
	ConditionalFilterFieldLookup, 
	SystemReadOnly
) VALUES (
	'Request', 
	'CardRelatedRequests', 
	0, 
	0, 
	0, 
	0, 
	0, 
	0, 
	0, 
	'', 
	'', 
	0, 
	0, 
	@CreatedBy, 
	@CurrentDate, 
	NULL, 
	NULL, 
	0, 
	0, 
	0, 
	0, 
	1, 
	0, 
	0, 
	1, 
	'RequestProfile', 
	'CardRelatedRequests', 
	0, 
	NULL, 
	NULL, 
	NULL, 
	0
)");
        }
    }
}
