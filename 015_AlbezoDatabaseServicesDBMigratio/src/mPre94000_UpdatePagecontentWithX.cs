/*
 * Declares a FluentMigrator pre-migration numbered 94000 and tagged PreMigration.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [PreMigration(94000), Tags("PreMigration")]
    public partial class mPre94000_UpdatePagecontentWithX : Migration
    {
        public override void Down()
        {
            // Rolling back through this migration stops here with NotImplementedException.
            throw new System.NotImplementedException();
        }
    }
}
