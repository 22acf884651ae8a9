/*
 * Defines three FluentMigrator migrations, each running one SQL statement made by formatting
 * MigrationHelper.PageContentTemplate for one Additional information card text. They share no
 * state and run in version order under the CPScript tag.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Migration(20210909170025604, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66546 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66546", "USA", "18", "N'Additional description'", "null", "Request > Additional information card title"));
        }
    }

    [Migration(20210909170025606, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66547 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66547", "USA", "9", "N'Details:'", "null", "Request > Additional information card field label"));
        }
    }

    /// <summary>
    /// Suffix 605 puts E66548 between E66546 (604) and E66547 (606), so it runs before E66547
    /// although it follows it in the file.
    /// </summary>
    [Migration(20210909170025605, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66548 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66548", "USA", "9", "N'Reason:'", "null", "Request > Additional information card field label"));
        }
    }
}
