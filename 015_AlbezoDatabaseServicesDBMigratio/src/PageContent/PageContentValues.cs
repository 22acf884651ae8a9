/*
 * Adds Dutch page-content entries through FluentMigrator. Each class is one migration whose Up
 * fills MigrationHelper.PageContentTemplate with seven positional arguments and executes the
 * resulting SQL. The arguments are, in order: the code NL, a numeric id matching the class-name
 * suffix, the code NLD, a number passed as text, the main text as a ready-quoted N'...' literal,
 * an alternate text as another N'...' literal or the bare word null, and an English note saying
 * where the text appears. The classes share no state. The runner applies them in ascending
 * Migration version rather than file order, records each applied version so Up runs once per
 * database, and finds every Down empty.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Version 20210730111309090 is larger than the 20210629... versions of the next nine classes,
    /// so this entry is applied after them even though it comes first here. Editing a version
    /// changes its place in that order, and a database that has already recorded the old number
    /// will run the migration again under the new one.
    /// </summary>
    [Tags("CPScript"), Migration(20210730111309090)]
    public class mPCID_NL66252 : Migration
    {
        /// <summary>
        /// With Down empty, rolling this migration back only deletes its version record and leaves
        /// the inserted text in the database.
        /// </summary>
        public override void Down()
        {
        }

        public override void Up()
        {
            // string.Format does no SQL escaping, so the fifth argument must already be a valid
            // Unicode literal, and an apostrophe inside the Dutch text would have to be written as
            // two. Because the texts carry their own quotes, the template inserts them as they
            // are, which lets the bare word null reach the SQL as the keyword rather than a quoted
            // string.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66252", "NLD", "18", "N'Factureringslocatie'", "null", "Section label contract profile  billing info card"));
        }
    }

    /// <summary>
    /// 20210629152560263 is the smallest version in this file, so this class runs first of all. The
    /// June group then interleaves as 264, 265, 266, 267 for ids 66255, 66257, 66259, 66261,
    /// followed by 273 to 276 for ids 66254, 66256, 66258, 66260.
    /// </summary>
    [Tags("CPScript"), Migration(20210629152560263)]
    public class mPCID_NL66253 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Here the alternate text is null, unlike NL66255 further down, which supplies a
            // second Dutch literal in the same position.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66253", "NLD", "18", "N'Belasting'", "null", "Section label contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560273)]
    public class mPCID_NL66254 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The note keeps its runs of spaces, because every argument is copied into the SQL
            // exactly as written, whitespace included.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66254", "NLD", "9", "N'Te gebruiken datum voor belastingberekeningen:'", "null", "Field label   contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560264)]
    public class mPCID_NL66255 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This class gives both text slots a value. The note's "Invoice, Cross charge" pairing
            // lines up with the fifth and sixth arguments in that order, so the sixth holds the
            // variant wording instead of null.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66255", "NLD", "18", "N'Factuurverdeling GB-rekeningen'", "N'Doorbelastingverdeling GB-rekeningen'", "Section label contract profile  billing info card (PSA: Invoice, PPM: Cross charge)"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560274)]
    public class mPCID_NL66256 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Ids 66256 to 66261 all carry the identical English note, so only the id and the
            // Dutch text tell these six rows apart.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66256", "NLD", "9", "N'Klant - hoofdadres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560265)]
    public class mPCID_NL66257 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66257", "NLD", "9", "N'Klant - factuuradres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    /// <summary>
    /// Within the address group the versions alternate between the 26x and 27x ranges, so 66257,
    /// 66259 and 66261 are applied before 66256, 66258 and 66260.
    /// </summary>
    [Tags("CPScript"), Migration(20210629152560275)]
    public class mPCID_NL66258 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // As with its neighbours, the main text must stay a single N'...' literal. Splitting
            // it or dropping the N prefix changes how the template's SQL parses the arguments that
            // follow.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66258", "NLD", "9", "N'Klant - verzendadres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560266)]
    public class mPCID_NL66259 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66259", "NLD", "9", "N'Contactpersoon - hoofdadres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560276)]
    public class mPCID_NL66260 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The id is passed as a quoted C# string, not a number, so string.Format copies the
            // digits straight into the SQL. It must match the class suffix to keep the two easy to
            // pair when searching.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66260", "NLD", "9", "N'Contactpersoon - factuuradres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    [Tags("CPScript"), Migration(20210629152560267)]
    public class mPCID_NL66261 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66261", "NLD", "9", "N'Contactpersoon - verzendadres'", "null", "billing address value  contract profile  billing info card"));
        }
    }

    /// <summary>
    /// This version, ending 105, falls between NL66288's 100 and NL66264's 106, so the July classes
    /// do not run in id order either.
    /// </summary>
    [Tags("CPScript"), Migration(20210730111309105)]
    public class mPCID_NL66262 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The <b> tags sit inside the SQL literal and pass through string.Format untouched, so
            // they become part of the stored text itself.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66262", "NLD", "13", "N'U hebt te late taken waarvoor een <b>statusupdate</b> nodig is'", "null", "Notification subject for Late task.  To be displayed in new notification list (bell icon)."));
        }
    }

    [Tags("CPScript"), Migration(20210730111309091)]
    public class mPCID_NL66263 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Main and alternate texts are identical here. Passing the same literal twice puts a
            // value in both slots, whereas null leaves the second slot empty.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66263", "NLD", "23", "N'Klant'", "N'Klant'", "Opportunity profile > Customer card title"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309106)]
    public class mPCID_NL66264 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66264", "NLD", "9", "N'Klantnaam:'", "N'Klantnaam:'", "Opportunity profile > Customer card field"));
        }
    }

    /// <summary>
    /// 20210830145832699 is larger than NL66266's ...681, so NL66266 is applied before this class
    /// despite its higher id.
    /// </summary>
    [Tags("CPScript"), Migration(20210830145832699)]
    public class mPCID_NL66265 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The note is copied byte for byte into the SQL, including its non-ASCII characters,
            // so the source file's encoding decides what actually gets stored.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66265", "NLD", "23", "N'Resourceprofiel'", "null", "Resource profile > title   ÿxÿ =Resource"));
        }
    }

    [Tags("CPScript"), Migration(20210830145832681)]
    public class mPCID_NL66266 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The number argument 5 appears only in this class among these migrations. Like the
            // text arguments, it is passed as a string and reaches the template unchanged.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66266", "NLD", "5", "N'Laatst gebruikt'", "null", "Resource > Qualifications card > date qualification was last used"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309093)]
    public class mPCID_NL66267 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The number argument here is 18, the same value used by the billing section labels
            // near the top. Those rows and this one share that argument while keeping separate
            // ids.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66267", "NLD", "18", "N'Hoofdcontactpersoon'", "null", "Opportunity profile > Customer card section title"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309108)]
    public class mPCID_NL66268 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The alternate slot is null here, while its sibling field NL66264 above repeats its
            // main text in that slot. The two customer-card fields therefore differ in whether the
            // second value is present.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66268", "NLD", "9", "N'Naam contactpersoon:'", "null", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309094)]
    public class mPCID_NL66269 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66269", "NLD", "9", "N'Titel:'", "null", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309109)]
    public class mPCID_NL66270 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The colon and hyphen in the text are plain characters inside the N'...' literal and
            // need no escaping. Only an apostrophe would.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66270", "NLD", "9", "N'E-mail:'", "null", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309095)]
    public class mPCID_NL66271 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66271", "NLD", "18", "N'Accountbeheer'", "null", "Opportunity profile > Customer card section title"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309110)]
    public class mPCID_NL66272 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66272", "NLD", "9", "N'Accountmanager:'", "null", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309096)]
    public class mPCID_NL66273 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This class supplies a different alternate wording rather than a copy or null, so the
            // sixth argument gives a variant label for the same id.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66273", "NLD", "9", "N'Telemarketeer:'", "N'Leidinggevende contactpersoon:'", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309111)]
    public class mPCID_NL66274 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Like NL66273 above, this class passes two distinct Dutch labels. Reordering the
            // fifth and sixth arguments would swap which wording the template stores as main and
            // which as alternate.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66274", "NLD", "9", "N'Verkoper:'", "N'Klantmanager:'", "Opportunity profile > Customer card field"));
        }
    }

    /// <summary>
    /// 20210924225645073 is larger than NL66276's ...067, so NL66276 runs before this class. Both
    /// run after every July and August version in this file.
    /// </summary>
    [Tags("CPScript"), Migration(20210924225645073)]
    public class mPCID_NL66275 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66275", "NLD", "24", "N'E-mail verzenden'", "null", "Request > Actions menu options"));
        }
    }

    [Tags("CPScript"), Migration(20210924225645067)]
    public class mPCID_NL66276 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The number argument 24 is shared only with NL66275 just above, the other
            // actions-menu entry.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66276", "NLD", "24", "N'Bestand bijvoegen'", "null", "Request > Actions menu options"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309115)]
    public class mPCID_NL66277 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Versions in this summary group, from NL66277 to NL66286, are spread across ...098 to
            // ...131, so the runner applies them in a mixed order rather than by id.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66277", "NLD", "26", "N'Opbrengsten'", "null", "Opportunity > Summary info > Heading"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309119)]
    public class mPCID_NL66278 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66278", "NLD", "26", "N'Prognose'", "null", "Opportunity > Summary info > Short form of Revenue forecast amount"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309116)]
    public class mPCID_NL66279 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66279", "NLD", "22", "N'Bedrag opbrengstenprognose'", "null", "Opportunity > Summary info > Tool tip for Forecast"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309120)]
    public class mPCID_NL66280 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The \" sequences are C# escapes that become plain double quotes in the formatted
            // SQL. Unlike apostrophes, double quotes do not end a single-quoted SQL string.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66280", "NLD", "26", "N'Waarschijnlijkheid'", "null", "Opportunity > Summary info > Short form of \"Probability to close\""));
        }
    }

    [Tags("CPScript"), Migration(20210730111309117)]
    public class mPCID_NL66281 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66281", "NLD", "26", "N'Sluitdatums'", "null", "Opportunity > Summary info > Heading"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309131)]
    public class mPCID_NL66282 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Version ...131 puts this class after most of its July neighbours, between NL66302 at
            // ...127 and NL66289 at ...132.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66282", "NLD", "26", "N'Bijgesteld'", "null", "Opportunity > Summary info > Short form of \"Revised close date\""));
        }
    }

    [Tags("CPScript"), Migration(20210730111309112)]
    public class mPCID_NL66283 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66283", "NLD", "26", "N'Feitelijk'", "null", "Opportunity > Summary info > Short form of \"Actual close date\""));
        }
    }

    [Tags("CPScript"), Migration(20210730111309098)]
    public class mPCID_NL66284 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The note's escaped quotes behave as in NL66280: only the C# source needs the
            // backslashes.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66284", "NLD", "26", "N'Oorspronkelijk'", "null", "Opportunity > Summary info > Short form of \"Initial close date\""));
        }
    }

    [Tags("CPScript"), Migration(20210730111309113)]
    public class mPCID_NL66285 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66285", "NLD", "9", "N'Telefoon:'", "null", "Opportunity profile > Customer card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309099)]
    public class mPCID_NL66286 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66286", "NLD", "22", "N'Sluitwaarschijnlijkheid'", "null", "Opportunity > Summary info > Tool tip for Probability"));
        }
    }

    [Tags("CPScript"), Migration(20210830145832700)]
    public class mPCID_NL66287 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The note again carries the same unusual characters as NL66265's note. They are
            // passed through as written and affect nothing but the stored note.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66287", "NLD", "9", "N'Personeelsafdeling'", "null", "Opportunity > General card field  ÿxÿ = workgroup"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309100)]
    public class mPCID_NL66288 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66288", "NLD", "9", "N'Valuta:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309132)]
    public class mPCID_NL66289 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This class gives both text slots a value. The sixth argument is a distinct wording
            // rather than null or a repeat of the fifth.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66289", "NLD", "9", "N'Factureringsafdeling:'", "N'Kostenstructuur:'", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309121)]
    public class mPCID_NL66290 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Same layout as NL66289: a main and an alternate Dutch field label for one id, with
            // the note shared by the other general-card fields.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66290", "NLD", "9", "N'Factureringstype:'", "N'Doorbelastingstype:'", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309133)]
    public class mPCID_NL66291 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66291", "NLD", "9", "N'Bron:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309122)]
    public class mPCID_NL66292 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66292", "NLD", "9", "N'Type:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309136)]
    public class mPCID_NL66293 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66293", "NLD", "9", "N'Prioriteit:'", "null", "Opportunity > General card field"));
        }
    }

    /// <summary>
    /// 20211027120135130 is the largest version in this file, so this class is applied last, after
    /// the NL66301 and NL66302 entries that follow it.
    /// </summary>
    [Tags("CPScript"), Migration(20211027120135130)]
    public class mPCID_NL66294 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66294", "NLD", "9", "N'Oorspronkelijk verzoek:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309137)]
    public class mPCID_NL66295 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The note's parenthesised pair matches the main and alternate texts in order: Product
            // for the fifth argument and Applicatie for the sixth.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66295", "NLD", "9", "N'Product:'", "N'Applicatie:'", "Opportunity > General card field  ÿxÿ= Product (PSA)/Application (ITD)"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309124)]
    public class mPCID_NL66296 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66296", "NLD", "9", "N'Boekperiode:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309138)]
    public class mPCID_NL66297 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66297", "NLD", "9", "N'Beschrijving:'", "null", "Opportunity > General card field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309125)]
    public class mPCID_NL66298 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The text has no trailing colon, unlike the other general-card field labels, and the
            // note calls it a boolean field. The stored value is exactly what is written here.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66298", "NLD", "9", "N'In de prognoserollup opnemen'", "null", "Opportunity > General card boolean field"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309139)]
    public class mPCID_NL66299 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This class passes two distinct Dutch titles, with the longer wording in the main
            // slot and the shorter one in the alternate slot.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66299", "NLD", "18", "N'Verkoopstatushistorie'", "N'Statushistorie'", "Opportunity profile > Sales status history card > title"));
        }
    }

    [Tags("CPScript"), Migration(20210730111309126)]
    public class mPCID_NL66300 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66300", "NLD", "18", "N'Prognosesamenvatting'", "null", "Opportunity profile > Forecast summary card title"));
        }
    }

    /// <summary>
    /// Version ...140 is the largest of the July versions, yet this class still runs before
    /// NL66294, whose October version comes later.
    /// </summary>
    [Tags("CPScript"), Migration(20210730111309140)]
    public class mPCID_NL66301 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66301", "NLD", "3", "N'Archivering annuleren'", "null", "Project profile - profile alert - button label"));
        }
    }

    /// <summary>
    /// At ...127 this class runs before NL66301 at ...140, although its id is one higher.
    /// </summary>
    [Tags("CPScript"), Migration(20210730111309127)]
    public class mPCID_NL66302 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The <strong> tags travel into the stored text just like the <b> tags in NL66262. The
            // literal still needs every apostrophe doubled if the wording changes.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66302", "NLD", "14", "N'Dit project <strong>wacht op goedkeuring</strong> voor archivering'", "null", "Project profile - profile alert - message"));
        }
    }
}
