/*
 * Applies the embedded ~PPW_LoadAssignments.sql script; the leading tilde is part of the resource
 * name that the lookup must match.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220331171702107, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220331171702107CPCode_AddressPWAsgNullError : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("~PPW_LoadAssignments.sql");
        }
    }
}
