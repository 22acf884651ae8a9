/*
 * Defines nineteen FluentMigrator migrations, each running one SQL statement made by formatting
 * MigrationHelper.PageContentTemplate with seven values for one request text entry. The runner
 * orders them by version across all files, not by position. Versions 20210824170029882 to
 * 20210824170029901 interleave with E66525 from a separate file, and E66529 runs later with a
 * version starting 20210901. Each Up is independent, shares no state and only hands its formatted
 * string to Execute.Sql. All of them use TransactionBehavior.None and the CPScript tag.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Suffix 882 is the lowest of the 20210824170029 group, so E66526 runs first. The even
    /// identifiers then take 883 to 891, and the odd ones except E66529 take 892 to 901, with
    /// E66525 at 892.
    /// </summary>
    [Migration(20210824170029882, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66526 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66526", "USA", "9", "N'Short description:'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// At 893, E66527 runs right after E66525 (892) from the other file and before E66531 (895).
    /// </summary>
    [Migration(20210824170029893, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66527 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66527", "USA", "9", "N'Initiator:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029883, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66528 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Both the fifth and sixth arguments are N'...' literals here, carrying Customer: and
            // Client: into their two slots of the template.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66528", "USA", "9", "N'Customer:'", "N'Client:'", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// The version starting 20210901 puts E66529 after every 20210824 migration, so it runs last of
    /// this file even though it sits fourth.
    /// </summary>
    [Migration(20210901170023095, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66529 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The same text goes into both the fifth and sixth slots. Its ÿ-delimited part reaches
            // the SQL unchanged, because string.Format never parses markup inside argument values.
            // The N prefix makes the literal Unicode, so the non-ASCII ÿ is not converted through
            // a code page. The seventh argument's ÿxÿ and semicolon are also plain text to
            // string.Format.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66529", "USA", "9", "N'ÿSingularTitle,Engagementÿ:'", "N'ÿSingularTitle,Engagementÿ:'", "Request/Resource request > General card field ; ÿxÿ = Contract (PSA)/Initiative (PPM)"));
        }
    }

    [Migration(20210824170029884, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66530 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66530", "USA", "9", "N'Project:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029895, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66531 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66531", "USA", "9", "N'Date required:'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// E66532 at 885 runs between E66530 (884) and E66534 (886).
    /// </summary>
    [Migration(20210824170029885, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66532 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The fourth argument is "18" here instead of "9"; like the others it is bare digits
            // and appears in the statement as written.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66532", "USA", "18", "N'Request details'", "null", "Request > General card > section title"));
        }
    }

    [Migration(20210824170029896, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66533 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66533", "USA", "9", "N'Assignee:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029886, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66534 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66534", "USA", "9", "N'Category:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029897, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66535 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66535", "USA", "9", "N'Subcategory:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029887, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66536 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Another entry with a non-null sixth argument: Operations center: goes into the slot
            // that holds null for most labels in this file.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66536", "USA", "9", "N'Support desk:'", "N'Operations center:'", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029898, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66537 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66537", "USA", "9", "N'Responsible:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029888, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66538 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66538", "USA", "9", "N'Service level agreement:'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029899, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66539 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Parentheses and the colon are ordinary characters inside the N'...' literal and need
            // no escaping.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66539", "USA", "9", "N'Response (hours):'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029889, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66540 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66540", "USA", "9", "N'Resolution (hours):'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029900, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66541 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66541", "USA", "9", "N'Escalation (hours):'", "null", "Request > General card > field label"));
        }
    }

    [Migration(20210824170029890, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66542 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66542", "USA", "9", "N'Asset:'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// E66543 at 901 has the highest suffix of the group, so it runs after all other 20210824170029
    /// migrations and before E66529.
    /// </summary>
    [Migration(20210824170029901, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66543 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66543", "USA", "9", "N'Reference number:'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// At suffix 891, E66544 is the last of the even-identifier run before E66525 at 892.
    /// </summary>
    [Migration(20210824170029891, TransactionBehavior.None)]
    [Tags("CPScript")]
    public class mPCID_E66544 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Unlike the field labels above, this entry passes "4" as the fourth argument, the
            // same value E66524 uses for its check box label.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "E", "66544", "USA", "4", "N'Suspended'", "null", "Request > General card > check box"));
        }
    }
}
