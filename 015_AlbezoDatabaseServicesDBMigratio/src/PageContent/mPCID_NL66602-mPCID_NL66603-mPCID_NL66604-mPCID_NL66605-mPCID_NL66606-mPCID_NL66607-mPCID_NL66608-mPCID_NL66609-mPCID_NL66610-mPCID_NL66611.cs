/*
 * Ten forward-only migrations each format MigrationHelper.PageContentTemplate with an NL/NLD text,
 * a fourth argument of 5, 7, 10 or 20, and a description, then queue the SQL with Execute.Sql.
 * Nine of them share the version prefix of the request-list files. The odd class numbers 66603 to
 * 66609 sit on versions ending 346 to 349, and the even ones 66602 to 66610 on 360 to 364.
 * mPCID_NL66611 has a larger version than all of them, so it runs after them.
 */
using FluentMigrator;
using System;
using System.Threading.Tasks;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Tags("CPScript")]
    [Migration(20220324132339360)]
    public class mPCID_NL66602 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The sixth argument is a second literal equal to the fifth. The call matches
            // mPCID_NL66597 except for the number and the fourth argument, which is 7 here.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66602", "NLD", "7", "N'Klant'", "N'Klant'", "Request list view > search option,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    /// <summary>
    /// Ending 346 follows mPCID_NL66601 (345), so these odd-numbered legend texts run before the
    /// even-numbered request-list headings that end 356 to 359.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220324132339346)]
    public class mPCID_NL66603 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66603", "NLD", "20", "N'Kritiek'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339361)]
    public class mPCID_NL66604 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66604", "NLD", "20", "N'Hoog'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339347)]
    public class mPCID_NL66605 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66605", "NLD", "20", "N'Normaal'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339362)]
    public class mPCID_NL66606 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66606", "NLD", "20", "N'Laag'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339348)]
    public class mPCID_NL66607 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66607", "NLD", "20", "N'Aangepaste prioriteit'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339363)]
    public class mPCID_NL66608 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // The description moves to view options while the fourth argument stays 7, as for the
            // search options before it.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66608", "NLD", "7", "N'Alle aanvragen'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339349)]
    public class mPCID_NL66609 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66609", "NLD", "7", "N'Mijn aanvragen'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339364)]
    public class mPCID_NL66610 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // {4} and {5} are two different literals here, so the sixth argument is not always
            // null or a copy of the fifth.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66610", "NLD", "5", "N'Factuurdatum'", "N'Doorbelastingsdatum'", "Invoice list view > column header  ÿxÿ = Invoice (PSA)/Cross charge (ITD)"));
        }
    }

    /// <summary>
    /// The version's prefix is larger than the rest of the file's. mPCID_NL66612, 66614, 66616,
    /// 66618, 66620 and 66624 (endings 629 to 640) all have smaller versions and are applied before
    /// this one, at 645.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117645)]
    public class mPCID_NL66611 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66611", "NLD", "10", "N'Activiteiten'", "null", "Time sheet > Task list header"));
        }
    }
}
