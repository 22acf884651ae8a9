/*
 * Up points one Section row, chosen by SectionKey and SectionId together, at a new ImagePath and
 * PageContentId. Down throws NotImplementedException, so it cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220202091656270)]
    public class m20220202091656270CPScript_CP1683209192 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"
UPDATE Section SET ImagePath = 'mdi-view-agenda-outline', PageContentId = 48010 WHERE SectionKey = 'EROOT' AND  SectionId = '35ba0b33-b086-4820-b062-7b8551316d00'
");
        }
    }
}
