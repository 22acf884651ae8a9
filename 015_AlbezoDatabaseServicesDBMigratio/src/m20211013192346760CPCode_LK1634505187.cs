/*
 * Upgrades by running the embedded SQL script daProjectEdit_GetPK.sql, and refuses any rollback
 * with an exception.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations {
    [Tags("CPCode")]
    [Migration(20211013192346760)]
    public class m20211013192346760CPCode_LK1634505187 : Migration {
        public override void Down() {
            throw new NotSupportedException();
        }

        public override void Up() {
            Execute.EmbeddedScript("daProjectEdit_GetPK.sql");
        }
    }
}
