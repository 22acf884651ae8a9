/*
 * Runs six embedded SQL scripts in sequence as a CPCode-tagged migration, three for Project and
 * then three for Task, and Down throws NotImplementedException.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPCode")]
    [Migration(20211013163953530, TransactionBehavior.Default)]
    public class m20211013163953530CPCode_ProjectplaceViews : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // Each name must match a resource embedded in the migration assembly, and the calls
            // run in the order written.
            Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectInitial.sql");
            Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectUpdate.sql");
            Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectDelete.sql");

            Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskCreate.sql");
            Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskUpdate.sql");
            Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskDelete.sql");
        }
    }
}
