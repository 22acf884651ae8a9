/*
 * Ten forward-only migrations. Each passes one NL/NLD page-content text, always with 20 as the
 * fourth argument, to MigrationHelper.PageContentTemplate and queues the formatted SQL with
 * Execute.Sql. Their versions interleave. The even class numbers 66582 to 66590 take versions
 * ending 329 to 333, and the odd ones 66583 to 66591 take 336 to 340. The runner therefore applies
 * all five even ones first. Migrations from the neighbouring files, with versions ending 334 and
 * 335, run between the two groups.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// The CPScript tag lets a runner that filters by tag include or leave out these migrations.
    /// The Migration number must be unique across the assembly, because FluentMigrator will not
    /// load two migrations with the same version.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220324132339329)]
    public class mPCID_NL66582 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Execute.Sql only queues the statement. The runner executes it when this version is
        /// applied and records the version, so this Up is not run again on the same database, even
        /// if its text is later edited.
        /// </summary>
        public override void Up()
        {
            // {4} is already written as a Unicode N'...' literal and {5} as the bare word null.
            // string.Format copies both unchanged and adds no quoting or escaping of its own.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66582", "NLD", "20", "N'Goedgekeurd'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339336)]
    public class mPCID_NL66583 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66583", "NLD", "20", "N'Gearchiveerd'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339330)]
    public class mPCID_NL66584 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66584", "NLD", "20", "N'Bevestigd'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339337)]
    public class mPCID_NL66585 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66585", "NLD", "20", "N'Gecrediteerd'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339331)]
    public class mPCID_NL66586 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66586", "NLD", "20", "N'Concept'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339338)]
    public class mPCID_NL66587 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66587", "NLD", "20", "N'Betaald'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339332)]
    public class mPCID_NL66588 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The space inside the literal passes through as is. An apostrophe in a new text would
            // have to be doubled, because the N'...' literal is built by hand and nothing escapes
            // it.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66588", "NLD", "20", "N'Gedeeltelijk betaald'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339339)]
    public class mPCID_NL66589 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66589", "NLD", "20", "N'Wacht op goedkeuring'", "null", "Invoices list view - status names in legend"));
        }
    }

    /// <summary>
    /// Ending 333 closes the even group. Among these files, the next versions applied are
    /// mPCID_NL66592 (334) and mPCID_NL66581 (335), and mPCID_NL66583 (336) only after them.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220324132339333)]
    public class mPCID_NL66590 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66590", "NLD", "20", "N'Wacht op tweede goedkeuring'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339340)]
    public class mPCID_NL66591 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66591", "NLD", "20", "N'Verzonden'", "null", "Invoices list view - status names in legend"));
        }
    }
}
