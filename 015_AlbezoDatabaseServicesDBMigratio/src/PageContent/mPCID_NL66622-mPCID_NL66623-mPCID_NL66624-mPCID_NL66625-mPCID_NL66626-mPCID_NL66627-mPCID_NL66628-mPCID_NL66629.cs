/*
 * Eight forward-only migrations supply NL/NLD time-sheet texts through
 * MigrationHelper.PageContentTemplate and Execute.Sql, in the same way as the file before. Six
 * share the previous file's version prefix: the even numbers 66624 to 66628 end 640, 649 and 650,
 * and the odd numbers 66623 to 66627 end 660 to 662. mPCID_NL66629 and mPCID_NL66622 carry
 * separate, larger versions. The version of 66622 is the largest in all six files, so it is
 * applied last even though its class number is the lowest here.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Tags("CPScript")]
    [Migration(20220920144824853)]
    public class mPCID_NL66622 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66622", "NLD", "22", "N'Taakstatus bijwerken'", "null", "Time sheet > tooltip for icon"));

        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117660)]
    public class mPCID_NL66623 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The N prefix marks the literal as a Unicode string, which keeps the ë as written
            // when the SQL runs.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66623", "NLD", "3", "N'Tijd kopiëren'", "null", "Time sheet > button for copying time entries"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117640)]
    public class mPCID_NL66624 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66624", "NLD", "5", "N'Taakstatus'", "null", "Time sheet > column heading over status columns"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117661)]
    public class mPCID_NL66625 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // N'Status' appears again with another number and description. Each Up only queues its
            // own statement, and no migration reads what another supplied.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66625", "NLD", "5", "N'Status'", "null", "Time sheet > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117649)]
    public class mPCID_NL66626 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66626", "NLD", "5", "N'Activiteit'", "null", "Time sheet > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117662)]
    public class mPCID_NL66627 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66627", "NLD", "5", "N'Project/beschrijving'", "null", "Time sheet > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117650)]
    public class mPCID_NL66628 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66628", "NLD", "5", "N'Acties'", "null", "Time sheet > column header"));
        }
    }

    /// <summary>
    /// This version lies between the shared-prefix group and mPCID_NL66622, so it is the seventh of
    /// these eight to be applied.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220726111525896)]
    public class mPCID_NL66629 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The whole message sits in one literal. It contains no apostrophe, so nothing inside
            // the N'...' needs doubling.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66629", "NLD", "5", "N'Kan deelvenster Details niet verbergen als er verplichte velden of andere validatieproblemen zijn.'", "null", "Time sheet > message when Details panel must be displayed even when set to hidden."));
        }
    }
}
