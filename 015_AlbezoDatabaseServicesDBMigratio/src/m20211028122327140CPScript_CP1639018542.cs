/*
 * Adds CPMetadata rows for the Request entity's related-item card fields, one row per listed
 * field, in a single INSERT ... SELECT; Down throws, so rollback fails.
 */
using FluentMigrator;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(2021_10_28_12_23_27_140)]
    public class m20211028122327140CPScript_CP1639018542 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Maps each entity to its field suffixes, and each entity-suffix pair becomes one
            // inserted row, so adding a name here adds a row.
            var entityFieldComp = new Dictionary<string, IEnumerable<string>>();
            entityFieldComp.Add("Request", new[] { "RelatedContracts", "RelatedOpportunities", "RelatedProjects", "RelatedTasks" });
            var entityFields = entityFieldComp;

            // SelectMany pairs each key with its suffixes, and the resulting SELECTs are joined
            // with UNION ALL. For Request and RelatedContracts, Field and BOPropertyName become
            // 'CardRelatedContracts' and BOName becomes 'RequestProfile'. Four rows result. Names
            // go into the SQL as they are, so they must contain no quote.
            this.Execute.Sql(@"
DECLARE @CurrentDate datetime = GETDATE(), @CreatedBy uniqueidentifier = 'B4059754-D32C-11D2-9AE7-006008A4D883';

INSERT INTO CPMetadata(
    Entity, Field, SystemMandatory, Mandatory, NotEditable, LockedAfterEntry, Minimum, Maximum, DuplicateCheck,
    TableName, ColumnName, SystemMaximum, PageContentId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, FieldFormat,
    Hidden, MultiSelect, AllowWF, ResetWF, FilteredConditionField, HistoryTracking, RowsNumber, BOName, BOPropertyName,
    MetadataType, Format, ConditionalFilterFieldName, ConditionalFilterFieldLookup, SystemReadOnly)

" +
string.Join(Environment.NewLine + "UNION ALL" + Environment.NewLine, entityFields.SelectMany(kvp => kvp.Value, (kvp, card) =>
"SELECT '" + kvp.Key + "', 'Card" + card + "', 0, 0, 0, 0, 0.0000, 0.0000, 0, '', '', 0, 0, @CreatedBy, @CurrentDate, NULL, NULL, 0, 0, 0, 0, 1, 0, 0, 1, '" + kvp.Key + "Profile', 'Card" + card + "', 0, NULL, NULL, NULL, 0"
)) + ";");
        }
    }
}
