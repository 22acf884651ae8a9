/*
 * Rebuilds the send condition of one email notification. It removes every condition row for a
 * fixed criteria id, rewrites the notification's expression, display text and SQL condition, then
 * inserts one new condition on the Project SyncProjectPlace field. Because the delete runs first,
 * a rerun still leaves exactly one condition row for that criteria id.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220324133506940, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220324133506940CPScript_CP_1704393761 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // The doubled quotes inside SQLCondition are SQL escapes, so the stored text holds
            // ordinary quoted literals. That stored query returns 1 when a Project row matches
            // @EntityId, has status A and passes the workspace id check, and 0 otherwise. The new
            // condition records a boolean change from 1 to 0. The UPDATE touches the notification
            // only if it is not deleted. SET NOCOUNT ON suppresses row-count messages until the
            // script switches it off at the end.
            Execute.Sql(@"
/*----------------------------------------------------------------------
                            !!! WARNING !!!

This script deletes all the records before recreating them.
Data can be lost if something has been changed manually.
----------------------------------------------------------------------*/


SET NOCOUNT ON

DECLARE @AdminId UNIQUEIDENTIFIER = 'B4059754-D32C-11D2-9AE7-006008A4D883'
DECLARE @EmailNotificationId UNIQUEIDENTIFIER = 'B573642C-1632-4379-AECC-EDF2C31FD601'
DECLARE @NotificationCriteriaId_SendToPP UNIQUEIDENTIFIER = '7a6b8f0d-fbca-4590-939f-1c758dcf15f7'

-- Tables impacted by this script
DELETE FROM EmailNotificationCondition WHERE NotificationCriteriaId = @NotificationCriteriaId_SendToPP

--Event Notification Setup

UPDATE EmailNotification
SET 
Expression = '7a6b8f0d-fbca-4590-939f-1c758dcf15f7 | 83fdd246-adc2-47f5-a379-6f6415a99d15',
DisplayExpression = 'SyncToProjectplace OR Deleted',
SQLCondition = 'SELECT CASE WHEN count(*) >= 1 THEN 1 ELSE 0 END FROM Project p WITH (NOLOCK) WHERE p.ProjectId = @EntityId AND p.ProjectStatus = ''A'' AND ISNULL(p.PPWorkspaceId,'''') <> '''''
WHERE
EmailNotificationId = @EmailNotificationId
AND Deleted = 0x0

--SyncToProjectplace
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
    @NotificationCriteriaId_SendToPP AS NotificationCriteriaId,
    @EmailNotificationId AS EmailNotificationId,
    'Project' AS Entity,
    'SyncProjectPlace' AS Field,
    'SyncToProjectplace' AS Expression,
    1 AS FromBooleanValue,
    0 As ToBooleanValue,
    5 AS FieldType,
    1 AS UsedInExpression,
    @AdminId AS CreatedBy,
    GETDATE() AS CreatedOn
    
SET NOCOUNT OFF

");
        }
    }
}
