/*
 * Applies the embedded ExportProjectPlaceExpPubProjectDelete.sql script; the next migration by
 * version, which shares this one's suffix, changes email notification rows.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220324131926980, TransactionBehavior.Default)]
    [Tags("CPCode")]
    public class m20220324131926980CPCode_CP_1704393761 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectDelete.sql");
        }
    }
}
