/*
 * Replaces the primary key of TaskAssignmentRequest with a composite key over RequestId, TaskId
 * and ResourceId, first dropping an index and the old key when they exist.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// 22.0.51.0
    /// Incorrect Primary key for Task Assignment Request table  
    /// </summary>
    [Migration(20220307223351427, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220307223351427CPScript_CPE_2021_00356 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // GO splits the script into batches that run in order, and the IF EXISTS guards let
            // each drop succeed whether or not its object is present. Adding the key fails if
            // existing rows repeat a (RequestId, TaskId, ResourceId) triple or hold NULL in any of
            // those columns.
            Execute.Sql(@"
IF EXISTS(SELECT * FROM sys.indexes WHERE Name = 'CIX_TaskAssignmentRequest_CPRowID')
DROP INDEX TaskAssignmentRequest.CIX_TaskAssignmentRequest_CPRowID
GO
IF EXISTS(SELECT * FROM sys.objects WHERE Name = 'PK_TaskAssignmentRequest')
ALTER TABLE TaskAssignmentRequest DROP CONSTRAINT PK_TaskAssignmentRequest
GO
ALTER TABLE TaskAssignmentRequest ADD CONSTRAINT PK_TaskAssignmentRequest 
PRIMARY KEY (RequestId, TaskId, ResourceId)
GO
");
        }
    }
}
