/*
 * Runs the embedded script daProjectEdit_GetPK.sql when migrating up; Down throws
 * NotImplementedException, so this migration cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(2021_10_29_15_45_10_603)]
    public class m20211029154510603CPCode_CP1639689401 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            this.Execute.EmbeddedScript("daProjectEdit_GetPK.sql");
        }
    }
}
