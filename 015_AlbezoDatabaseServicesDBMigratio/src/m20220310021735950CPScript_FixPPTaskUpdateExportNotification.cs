/*
 * Changes one email notification so its expression reads UpdatedOn OR zPP-Value: it rewrites the
 * stored expression, adds a condition row on the zPP-Value task field, and deletes the conditions
 * tied to a third criteria id.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Fix PP Task Update Export Notification
    /// </summary>
    [Migration(20220310021735950, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220310021735950CPScript_FixPPTaskUpdateExportNotification : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // @ItemName finds the TaskText slot that the earlier UDF migration gave zPP-Value,
            // such as TaskText14; if no such description exists it stays NULL, and the condition
            // row gets a NULL Field. The Expression joins two criteria ids with ' | ' in the same
            // order as DisplayExpression, and the second id is the one inserted below. The insert
            // has no existence check, so it depends on running only once.
            Execute.Sql(@"
DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @ItemName VARCHAR(50)
SET @ItemName = (SELECT Item FROM TitleDefinitionDescription td WITH (NOLOCK) WHERE td.TitleDefinitionType = 'TaskText' AND td.Caption = 'zPP-Value')
UPDATE EmailNotification
SET Expression = '120B123C-D56D-456D-8B94-83078F51482A | 2FB164A1-0378-4791-A620-7C23262221F4',
DisplayExpression = 'UpdatedOn OR zPP-Value'
WHERE
EmailNotificationId = '63A45E30-4D63-40C0-9B6B-895D91AB7ED7'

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
    '2FB164A1-0378-4791-A620-7C23262221F4' AS NotificationCriteriaId,
    '63A45E30-4D63-40C0-9B6B-895D91AB7ED7' AS EmailNotificationId,
    'Task' AS Entity,
    @ItemName AS Field,
    'zPP-Value' AS Expression,
    3 AS FieldType,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn

DECLARE @NotificationCriteriaId_TaskUpdatedBy UNIQUEIDENTIFIER = '3A16CD8F-CECC-4AC5-A5C5-B922F3F31B6D'
DELETE EmailNotificationCondition WHERE NotificationCriteriaId = @NotificationCriteriaId_TaskUpdatedBy

");
        }
    }
}
