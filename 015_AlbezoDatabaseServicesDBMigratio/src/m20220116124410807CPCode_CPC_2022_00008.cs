/*
 * Creates F_UrlEncode from an SQL script embedded in this assembly. Down throws, so this migration
 * cannot be rolled back.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20220116124410807, TransactionBehavior.Default)]
    public class m20220116124410807CPCode_CPC_2022_00008 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("F_UrlEncode.sql");
        }
    }
}
