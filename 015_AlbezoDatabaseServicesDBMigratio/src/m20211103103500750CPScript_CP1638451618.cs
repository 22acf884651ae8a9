/*
 * Inserts one CPMetadata row for a RequestId field on the Project entity, linked to column
 * RequestId of table Request and to page content 66294; Down throws, so rollback fails.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(2021_11_03_10_35_00_750)]
    public class m20211103103500750CPScript_CP1638451618 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The values match the column list by position. TableName and ColumnName point at
            // Request.RequestId, and BOName and BOPropertyName map the field to
            // ProjectEntity.OriginatingRequests. FieldFormat, ResetWF and RowsNumber are 1. The
            // DECLARE and INSERT must stay in one batch, since T-SQL variables live only within
            // their batch.
            this.Execute.Sql(@"DECLARE @CurrentDate datetime = GETDATE(), @CreatedBy uniqueidentifier = 'B4059754-D32C-11D2-9AE7-006008A4D883'

INSERT INTO CPMetadata
(Entity, 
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
)
       SELECT 'Project', 
              'RequestId', 
              0, 
              0, 
              0, 
              0, 
              0, 
              0, 
              0, 
              'Request', 
              'RequestId', 
              0, 
              66294, 
              @CreatedBy, 
              @CurrentDate, 
              NULL, 
              NULL, 
              1, 
              0, 
              0, 
              0, 
              1, 
              0, 
              0, 
              1, 
              'ProjectEntity', 
              'OriginatingRequests', 
              0, 
              NULL, 
              NULL, 
              NULL, 
              0");
        }
    }
}
