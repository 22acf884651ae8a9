/*
 * Adds a nonclustered index on WorkflowProcessInstance keyed by WFProcessId then Completed, with
 * Entity as an included column.
 */
using System;
using FluentMigrator;
using System.Data.SqlClient;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20211202103057827)]
    public class m20211202103057827CPScript_CPE_2021_00337 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // The name check looks across sys.indexes for every table, so a rerun, or any index
            // with the same name, skips the creation.
            Execute.Sql(@"
IF NOT EXISTS(SELECT TOP 1 1 FROM sys.indexes WHERE Name = 'IX_WorkflowProcessInstance_WFProcessId')
CREATE NONCLUSTERED INDEX IX_WorkflowProcessInstance_WFProcessId
ON [dbo].[WorkflowProcessInstance] ([WFProcessId], [Completed])
INCLUDE ([Entity])
            ");
        }
    }
}
