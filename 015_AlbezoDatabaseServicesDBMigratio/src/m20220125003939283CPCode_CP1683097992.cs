/*
 * Runs the embedded ARC_GenerateEmptyArcDestDB.sql script within the default transaction behavior.
 * Down throws NotSupportedException, so this migration cannot be rolled back.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220125003939283, TransactionBehavior.Default)]
    public class m20220125003939283CPCode_CP1683097992 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("ARC_GenerateEmptyArcDestDB.sql");
        }
    }
}
