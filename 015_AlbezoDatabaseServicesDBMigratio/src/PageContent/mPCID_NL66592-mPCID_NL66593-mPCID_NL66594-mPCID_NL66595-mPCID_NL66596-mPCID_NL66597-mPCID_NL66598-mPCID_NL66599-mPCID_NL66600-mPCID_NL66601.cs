/*
 * Ten forward-only migrations supply NL/NLD texts whose descriptions name the request list view.
 * Each formats MigrationHelper.PageContentTemplate with seven strings and runs the result through
 * Execute.Sql. The versions do not follow the class numbers. mPCID_NL66592 has the smallest
 * (ending 334), the other even-numbered ones end 356 to 359, and the odd-numbered ones end 341 to
 * 345. So 66593, 66595, 66597, 66599 and 66601 all run before 66594.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Tags("CPScript")]
    [Migration(20220324132339334)]
    public class mPCID_NL66592 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66592", "NLD", "5", "N'Type'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339341)]
    public class mPCID_NL66593 : Migration
    {
        /// <summary>
        /// A rollback reaching this version stops with NotSupportedException; nothing in Down
        /// touches the text that Up supplied.
        /// </summary>
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66593", "NLD", "5", "N'Prioriteit'", "null", "Request list view > column heading"));
        }
    }

    /// <summary>
    /// Ending 356 places this after every odd-numbered migration of this file. It also comes after
    /// mPCID_NL66603 to mPCID_NL66609 of the next file, whose versions end 346 to 349.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220324132339356)]
    public class mPCID_NL66594 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66594", "NLD", "5", "N'Korte beschrijving'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339342)]
    public class mPCID_NL66595 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66595", "NLD", "5", "N'Toewijzing'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339357)]
    public class mPCID_NL66596 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // N'Status' is the same text used by mPCID_NL66578. The two calls differ only in the
            // number passed as {1} and in the description, so each remains a separate entry.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66596", "NLD", "5", "N'Status'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339343)]
    public class mPCID_NL66597 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // Here {5} is a second literal instead of null, and it holds the same text as {4}.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66597", "NLD", "5", "N'Klant'", "N'Klant'", "Request list view > column heading,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339358)]
    public class mPCID_NL66598 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66598", "NLD", "5", "N'Gerapporteerd op'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339344)]
    public class mPCID_NL66599 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The fourth argument changes from 5 to 7 for the entries described as search options.
            // It is passed as plain text, and only the template decides how it is used.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66599", "NLD", "7", "N'Aanvraag'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339359)]
    public class mPCID_NL66600 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66600", "NLD", "7", "N'Toewijzing'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339345)]
    public class mPCID_NL66601 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66601", "NLD", "7", "N'Status'", "null", "Request list view > search option"));
        }
    }
}
