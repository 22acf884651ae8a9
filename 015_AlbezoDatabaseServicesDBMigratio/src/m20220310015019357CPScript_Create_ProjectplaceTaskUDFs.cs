/*
 * Creates two task user-defined text fields, zPP-Calc and zPP-Value, by taking the next two free
 * TaskText slot numbers and writing matching rows into CodeType, TitleDefinition,
 * TitleDefinitionDescription and CPMetadata. A table variable holds both field definitions, so
 * every insert reads the same names and numbers. zPP-Calc is stored as a calculated field whose
 * formula executes CPCALC_ChangezPPValue, while zPP-Value is stored as a plain field. The whole
 * body is skipped when a TaskText description with either caption already exists.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Create zPP-Value/Calc UDFs
    /// </summary>
    [Migration(20220310015019357, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220310015019357CPScript_Create_ProjectplaceTaskUDFs : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// All the inserts sit in one Execute.Sql call with no GO, so they form a single batch that
        /// shares the table variable and commits or rolls back with the migration's default
        /// transaction.
        /// </summary>
        public override void Up()
        {
            // Slot example: if the highest TaskText item is TaskText12, @MaxCount is 12, so
            // zPP-Calc gets TaskText13 and Text13, and zPP-Value gets TaskText14 and Text14. The
            // MAX cast needs every TaskText item to end in digits, and if there are no TaskText
            // rows @MaxCount is NULL, which makes the derived names NULL. Only zPP-Calc gets
            // Calculation, ValidFormula and CPMetadata NotEditable set to 1. The two rows also
            // differ in Formula and CalculateFrequency. VARCHAR(3) holds slot numbers up to 999.
            Execute.Sql(@"
IF NOT EXISTS (SELECT TOP 1 1 FROM TitleDefinitionDescription td WITH (NOLOCK) WHERE td.TitleDefinitionType = 'TaskText' AND td.Caption IN ('zPP-Value','zPP-Calc'))
BEGIN
DECLARE @MaxCount Integer = (SELECT MAX(CAST(REPLACE(Item,'TaskText','') AS Integer)) FROM TitleDefinition WITH (NOLOCK) WHERE TitleDefinitionType = 'TaskText')
DECLARE @UDFToCreate table
(
    Entity varchar(25),
    TableName varchar(25),
    ItemName varchar(30),
    ItemNameId varchar(30),
    FieldId varchar(30),
    Lang varchar(3),
    Caption nvarchar(255),
    FieldFormat tinyint
)

INSERT INTO @UDFToCreate (Entity, TableName, ItemName, ItemNameId, FieldId, Lang, Caption, FieldFormat)
    SELECT 'Task', 'Tasks', 'TaskText', 'TaskText'+ CAST(@MaxCount + 1 AS VARCHAR(3)), 'Text' + CAST(@MaxCount + 1 AS VARCHAR(3)), 'E', 'zPP-Calc', 3
    UNION ALL
    SELECT 'Task', 'Tasks', 'TaskText', 'TaskText'+ CAST(@MaxCount + 2 AS VARCHAR(3)), 'Text' + CAST(@MaxCount + 2 AS VARCHAR(3)), 'E', 'zPP-Value', 3

-- CodeType
INSERT INTO CodeType
(
    CodeType
)
SELECT u.ItemNameID FROM @UDFToCreate u

-- TitleDefinition
INSERT INTO TitleDefinition
(
    TitleDefinitionType,
    Item,
    CustomCode,
    Mandatory,
    UnUsed,
    AllowValues,
    Restricted,
    IncludeInScreening,
    UsedWithPlanningRequests,
    Calculation,
    Formula,
    SurveyDuration,
    ValidFormula,
    IncludeInRequestScreening,
    UseWithCandidates,
    AvailToGuest,
    AssociatedEntity,
    MultiSelect,
    DefaultValues,
    CalculateFrequency,
    LastCalculate,
    UDFHistoryTracking,
    AllowGuestEdit
)
SELECT u.ItemName,u.ItemNameId,1,0,0,0,0,0,0,1,'(exec CPCALC_ChangezPPValue @TaskId, @PARA_VAR OUTPUT)',NULL,1,0,0,0,NULL,0,NULL,-2,NULL,0,0 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Calc'
UNION ALL
SELECT u.ItemName,u.ItemNameId,1,0,0,0,0,0,0,0,NULL,NULL,0,0,0,0,NULL,0,NULL,1,NULL,0,0 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Value'

-- TitleDefinitionDescription
INSERT INTO TitleDefinitionDescription
(
    Language,
    TitleDefinitionType,
    Item,
    Caption,
    UpdatedOn,
    UpdatedBy,
    TitleDefinitionDescriptionId,
    PageContentId,
    bCustomCaption
)
SELECT u.Lang,u.ItemName,u.ItemNameId,u.Caption,GETDATE(),'B4059754-D32C-11D2-9AE7-006008A4D883',NEWID(),NULL,1 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Calc'
UNION ALL
SELECT u.Lang,u.ItemName,u.ItemNameId,u.Caption,GETDATE(),'B4059754-D32C-11D2-9AE7-006008A4D883',NEWID(),NULL,1 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Value'

-- CPMetadata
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
    [Hidden],
    MultiSelect,
    AllowWF,
    ResetWF,
    FilteredConditionField,
    HistoryTracking
)
SELECT u.Entity,u.FieldId,0,0,1,0,0,0,0,u.TableName,'',255,0,'B4059754-D32C-11D2-9AE7-006008A4D883',GETDATE(),'B4059754-D32C-11D2-9AE7-006008A4D883',GETDATE(),u.FieldFormat,1,0,0,1,0,0 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Calc'
UNION ALL
SELECT u.Entity,u.FieldId,0,0,0,0,0,0,0,u.TableName,'',255,0,'B4059754-D32C-11D2-9AE7-006008A4D883',GETDATE(),'B4059754-D32C-11D2-9AE7-006008A4D883',GETDATE(),u.FieldFormat,1,0,0,1,0,0 FROM @UDFToCreate u WHERE u.Caption = 'zPP-Value'
END
");
        }
    }
}
