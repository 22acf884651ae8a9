/*
 * Defines twenty-eight FluentMigrator migrations. Each one runs a single SQL statement, made by
 * filling MigrationHelper.PageContentTemplate with seven fixed values for one text entry.
 * FluentMigrator finds the classes through their Migration attributes and runs Up in ascending
 * version order. So neither the order in the file nor the class names nor the identifiers inside
 * them decide when each one runs. The classes share no state: each Up only formats the template
 * and hands the string to Execute.Sql, which the runner executes when that version is applied.
 * Every attribute sets TransactionBehavior.None and the same tag.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// The long number is the migration version. It must be unique across all migrations the runner
    /// loads, and it alone sets the run order. This one, ending 207, runs after E66376 (204),
    /// E66378 (205) and E66380 (206) below, even though it comes first in the file.
    /// </summary>
    [Migration(20210820120049207, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66375 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Runs only when the database is migrated up past this version. FluentMigrator records the
        /// version afterwards, so a database that already has it skips this method. With
        /// TransactionBehavior.None the runner opens no transaction around the statement.
        /// </summary>
        public override void Up()
        {
            // string.Format puts these seven strings into the template by position, {0} for "E"
            // through {6} for the description, and does no escaping. The fifth is already T-SQL
            // text: N'City:' is a Unicode string literal. The sixth, "null", goes in as the bare
            // NULL keyword rather than a quoted string. Any apostrophe in a new text must be
            // doubled ('') inside the N'...' literal, or the statement breaks.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66375", "USA", "9", "N'City:'", "null", "Resource > General card > field label"));
        }
    }

    /// <summary>
    /// This is the lowest version of the 204 to 210 group, so E66376 runs first. The group then
    /// runs 204 E66376, 205 E66378, 206 E66380, 207 E66375, 208 E66377, 209 E66379, 210 E66381.
    /// </summary>
    [Migration(20210820120049204, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66376 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The slash in State/Province is ordinary text inside the literal and needs no
            // escaping in T-SQL or in string.Format.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66376", "USA", "9", "N'State/Province:'", "null", "Resource > General card > field label"));
        }
    }

    [Migration(20210820120049208, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66377 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66377", "USA", "9", "N'ZIP/Postal code:'", "null", "Resource > General card > field label"));
        }
    }

    [Migration(20210820120049205, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66378 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Only the identifier, the label text and the version differ from the neighbouring
            // migrations; the fourth argument "9" and the description are the same as for the
            // other field labels of this group.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66378", "USA", "9", "N'Office phone:'", "null", "Resource > General card > field label"));
        }
    }

    [Migration(20210820120049209, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66379 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66379", "USA", "9", "N'Office phone extension:'", "null", "Resource > General card > field label"));
        }
    }

    [Migration(20210820120049206, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66380 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66380", "USA", "9", "N'Mobile:'", "null", "Resource > General card > field label"));
        }
    }

    [Migration(20210820120049210, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66381 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66381", "USA", "9", "N'Fax:'", "null", "Resource > General card > field label"));
        }
    }

    /// <summary>
    /// Versions starting 20210730 are smaller than every 20210820 version above. On a fresh
    /// database, this migration and E66383 to E66386 therefore run before E66375 to E66381, despite
    /// their place in the file.
    /// </summary>
    [Migration(20210730111309086, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66382 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66382", "USA", "24", "N'View workload'", "null", "Resource > more actions menu"));
        }
    }

    /// <summary>
    /// Within the 20210730111309 group the order is 086 E66382, 087 E66384, 088 E66386, 101 E66383,
    /// 102 E66385, so this migration runs fourth of the five.
    /// </summary>
    [Migration(20210730111309101, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66383 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66383", "USA", "24", "N'View to-do list'", "null", "Resource > more actions menu"));
        }
    }

    [Migration(20210730111309087, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66384 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66384", "USA", "24", "N'View completed tasks'", "null", "Resource > more actions menu"));
        }
    }

    [Migration(20210730111309102, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66385 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66385", "USA", "24", "N'Print'", "null", "Resource > more actions menu"));
        }
    }

    [Migration(20210730111309088, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66386 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66386", "USA", "24", "N'Availability'", "null", "Resource > menu bar item"));
        }
    }

    /// <summary>
    /// Fourteen migrations share the 20210805114532 prefix and run in suffix order. Suffixes 467 to
    /// 474 cover E66387, E66388 and the even identifiers E66390 to E66400. Suffixes 480 to 486 then
    /// cover the odd identifiers E66389 to E66401, except E66399.
    /// </summary>
    [Migration(20210805114532467, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66387 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The fourth argument changes from "9" to "23" here; it is passed as bare digits
            // without quotes, so it appears in the statement exactly as written.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66387", "USA", "23", "N'Functions'", "null", "Resource > Functions card > title"));
        }
    }

    [Migration(20210805114532468, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66388 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66388", "USA", "9", "N'Primary function:'", "null", "Resource > Functions card > field label"));
        }
    }

    [Migration(20210805114532480, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66389 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66389", "USA", "9", "N'Effective date:'", "null", "Resource > Functions card > field label"));
        }
    }

    [Migration(20210805114532469, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66390 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66390", "USA", "9", "N'Functions:'", "null", "Resource > Functions card > field label"));
        }
    }

    [Migration(20210805114532481, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66391 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66391", "USA", "23", "N'Project history'", "null", "Resource > Project history card > title"));
        }
    }

    [Migration(20210805114532470, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66392 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Here the sixth argument is a second N'...' literal instead of null, so the template
            // receives Client in that slot while the fifth still holds Customer.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66392", "USA", "5", "N'Customer'", "N'Client'", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532482, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66393 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66393", "USA", "5", "N'Industry type'", "N'Department type'", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532471, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66394 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66394", "USA", "5", "N'Project'", "null", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532483, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66395 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66395", "USA", "5", "N'Project classification'", "null", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532472, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66396 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66396", "USA", "5", "N'Current status'", "null", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532484, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66397 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66397", "USA", "5", "N'Project value'", "null", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532473, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66398 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66398", "USA", "5", "N'Billable'", "N'Chargeable'", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// E66399's version starts 20210825, later than the 20210805 versions around it, so it runs
    /// after all of them and after the 20210820 group as well.
    /// </summary>
    [Migration(20210825130023453, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66399 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The seventh argument is passed without N'...' quoting, unlike the fifth and sixth;
            // string.Format places this longer description unchanged.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66399", "USA", "5", "N'Last activity'", "null", "Resource > Project history card > column heading > date of last task assignment activity"));
        }
    }

    [Migration(20210805114532474, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66400 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // E66400 ends 474 and is the last of the even-identifier run before the 480 suffixes
            // start with E66389.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66400", "USA", "5", "N'Billing role'", "N'Staffing level'", "Resource > Project history card > column heading"));
        }
    }

    [Migration(20210805114532486, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66401 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66401", "USA", "5", "N'Function'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// With a version starting 20220203, this is the last migration of the file to run, after every
    /// other version in it.
    /// </summary>
    [Migration(20220203112857148, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66402 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66402", "USA", "23", "N'Finance'", "null", "Project > Finance card title"));
        }
    }
}
