using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20220921092150857)]
    public class m20220921092150857CPScript_Branding_AlbeZo : Migration
    {
        /// <summary>
        /// Rollback is not supported; FluentMigrator runs this Down only when migrating down past
        /// this version, and the throw stops that.
        /// </summary>
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The two-pass replace through a temporary marker lets rows already holding 'AlbeZo'
            // end unchanged, since REPLACE compares case-insensitively under the usual default
            // collation. Only rows with PagecontentId below 300000 are touched.
            Execute.Sql(@"
                UPDATE Pagecontent SET ContentShort = REPLACE(ContentShort, 'Albezo', 'AlbeZoxxx') WHERE ContentShort LIKE '%Albezo%' AND PagecontentId < 300000
                UPDATE Pagecontent SET ContentITD = REPLACE(ContentITD, 'Albezo', 'AlbeZoxxx') WHERE ContentITD IS NOT NULL AND ContentITD LIKE '%Albezo%' AND PagecontentId < 300000

                UPDATE Pagecontent SET ContentShort = REPLACE(ContentShort, 'AlbeZoxxx', 'AlbeZo') WHERE ContentShort LIKE '%AlbeZoxxx%' AND PagecontentId < 300000
                UPDATE Pagecontent SET ContentITD = REPLACE(ContentITD, 'AlbeZoxxx', 'AlbeZo') WHERE ContentITD IS NOT NULL AND ContentITD LIKE '%AlbeZoxxx%' AND PagecontentId < 300000
");
        }
    }
}
