/*
 * Marks one IE category, the IE names under it and seven email notifications as System rows,
 * leaving out rows marked deleted.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(020220315131518670, TransactionBehavior.Default)]
    [Tags("CPScript")]
    public class m20220315131518670CPScript_CP_1704393070part2 : Migration
    {
        public override void Down()
        {
            throw new System.NotSupportedException();
        }

        public override void Up()
        {
            // This depends on the System columns of IECategory and EmailNotification added by the
            // preceding migration, whose lower version number runs first. Rows with Deleted set
            // are left unchanged, and ids with no row are ignored.
            Execute.Sql(@"
DECLARE @IECategoryId UNIQUEIDENTIFIER = '03DA5009-9D58-405F-AF77-9BBC6BEBF943'
--Set System to 1
UPDATE IECategory
SET [System] = 0x1
WHERE IECategoryId = @IECategoryId
AND Deleted = 0x0

UPDATE IEName
SET [System] = 0x1
WHERE IECategoryId = @IECategoryId
AND Deleted = 0x0

--EmailNotification
UPDATE EmailNotification
SET [System] = 0x1
WHERE EmailNotificationId IN ('B573642C-1632-4379-AECC-EDF2C31FD601','DCB0F7DB-1A3C-46E6-BB8A-1E4BF55582B8','53026BA9-2AC4-4B76-8636-C28BE023866F',
'182C47D4-DD8A-4E1D-827B-E381592CE007','779CA104-7CDE-4003-83DA-991BA4C38991','48279F23-746C-4F60-8A34-7B62052AC2E8',
'63A45E30-4D63-40C0-9B6B-895D91AB7ED7')
AND Deleted = 0x0

");
        }
    }
}
