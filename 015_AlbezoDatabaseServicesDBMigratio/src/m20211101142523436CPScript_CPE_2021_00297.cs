using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(2021_11_01_14_25_23_436)]
    public class m20211101142523436CPScript_CPE_2021_00297 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The existing index is dropped first so the CREATE does not fail when the migration
            // meets a database that already has it; the index is placed on the Albezo2
            // filegroup, which must exist.
            this.Execute.Sql(@"
IF  EXISTS (SELECT * FROM sysindexes WHERE id = OBJECT_ID(N'[dbo].[StandardTaskTime]') AND name = N'IX_StandardTaskTime_AdjustmentTimeParent')
DROP INDEX StandardTaskTime.[IX_StandardTaskTime_AdjustmentTimeParent]

CREATE NONCLUSTERED INDEX [IX_StandardTaskTime_AdjustmentTimeParent] ON [dbo].[StandardTaskTime]
(
	[AdjustmentTimeParent] ASC,
	[ResourceId] ASC,
	[TimeId] ASC,
	[StartTime] ASC
)WITH (FILLFACTOR = 80) ON [Albezo2]
GO
");
        }
    }
}
