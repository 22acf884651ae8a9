/*
 * Registers a FluentMigrator migration tagged CPScript and ordered by version 20210625102546687;
 * its Down step throws, so rolling back through this version fails.
 */
using System;
using System.Data.SqlClient;
using FluentMigrator;


namespace Albezo.DatabaseServices.DBMigration.Migrations
{
    [Tags("CPScript")]
    [Migration(20210625102546687)]
    public partial class m20210625102546687CPScript_TP316750 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }
    }
}
