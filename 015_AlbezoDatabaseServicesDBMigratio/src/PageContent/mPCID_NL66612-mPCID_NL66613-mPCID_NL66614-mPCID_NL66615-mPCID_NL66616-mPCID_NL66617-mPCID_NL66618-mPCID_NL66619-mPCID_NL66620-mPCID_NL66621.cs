/*
 * Ten forward-only migrations share one version prefix. Each passes an NL/NLD text described as
 * part of the time sheet into MigrationHelper.PageContentTemplate and queues the formatted SQL
 * with Execute.Sql. The even class numbers take versions ending 629 and 635 to 638, and the odd
 * ones take 646 to 648 and 658 to 659. So all five even ones run before mPCID_NL66613, and so do
 * mPCID_NL66624 (640) and mPCID_NL66611 (645) from the neighbouring files.
 */
using FluentMigrator;
using System;
using System.Threading.Tasks;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Ending 629 is the lowest version among the migrations in this file and the next that share
    /// this prefix, so this text is applied first of them.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117629)]
    public class mPCID_NL66612 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66612", "NLD", "9", "N'Actieve taken'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117646)]
    public class mPCID_NL66613 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66613", "NLD", "9", "N'Voltooide taken'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117635)]
    public class mPCID_NL66614 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66614", "NLD", "17", "N'Activiteit zoeken'", "null", "Time sheet > Task list  > search box placeholder text"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117647)]
    public class mPCID_NL66615 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // The description contains parentheses and a comma. string.Format parses only the
            // format string for braces, so the argument strings pass through whole, even if one of
            // them contained a brace.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66615", "NLD", "9", "N'Niet aan project gekoppelde tijd'", "null", "Time sheet > Task list  > non-project task (if task description is empty, will display at second row)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117636)]
    public class mPCID_NL66616 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66616", "NLD", "7", "N'Verzoeken'", "null", "Time sheet > display options"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117648)]
    public class mPCID_NL66617 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66617", "NLD", "3", "N'Vandaag'", "null", "Time sheet > button on calendar to move to current date"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117637)]
    public class mPCID_NL66618 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66618", "NLD", "4", "N'Deelvenster Details'", "null", "Time sheet > toggle switch to display Details panel"));
        }
    }

    /// <summary>
    /// Ending 658 puts this after mPCID_NL66626 (649) and mPCID_NL66628 (650) of the next file.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117658)]
    public class mPCID_NL66619 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The last argument is an empty string, so whatever {6} occupies in the template is
            // filled with nothing. The other six arguments are formed as in the rest of the file.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66619", "NLD", "23", "N'Urenstaat'", "null", ""));
        }
    }

    /// <summary>
    /// mPCID_NL66620 and mPCID_NL66621 supply a pair of hide/show toggle texts. Their versions end
    /// 638 and 659, so several other migrations are applied between them.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117638)]
    public class mPCID_NL66620 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66620", "NLD", "3", "N'Activiteiten verbergen'", "null", "Time sheet > toggle to show/hide panel")); 
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117659)]
    public class mPCID_NL66621 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66621", "NLD", "3", "N'Activiteiten weergeven'", "null", "Time sheet > toggle to show/hide panel"));
        }
    }
}
