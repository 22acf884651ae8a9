/*
 * Applies seven embedded SQL scripts one after another when this migration runs.
 */
using System;
using FluentMigrator;
using System.Data.SqlClient;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Adds a CPCode script to Albezo.
    /// </summary>
    [Tags("CPCode")]
    [Migration(20220706141414443)]
    public class m20220706141414443CPCode_CP1638453883 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // The calls run in this order, so a script may use objects that an earlier script in
            // the list has created. A failing script stops the ones after it.
            Execute.EmbeddedScript("~OpenTaskRoles.sql");
            Execute.EmbeddedScript("~OpenTaskWorkgroups.sql");
            Execute.EmbeddedScript("~OpenTaskGlobalWorkgroups.sql");
            Execute.EmbeddedScript("~Tasks.sql");
            Execute.EmbeddedScript("~PPW_LoadTasks.sql");
            Execute.EmbeddedScript("~PPW_SaveOpenTaskRestrictions.sql");
            Execute.EmbeddedScript("CSLA_Task_SaveTasks.sql");
        }
    }
}
