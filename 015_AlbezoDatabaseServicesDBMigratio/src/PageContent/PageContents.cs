/*
 * Inserts Dutch page-content text through a series of FluentMigrator migrations, one class per
 * text id. Each Up fills MigrationHelper.PageContentTemplate through string.Format with seven
 * positional values and runs the result as raw SQL. The classes share no state and never call each
 * other. FluentMigrator runs them in ascending order of the version in each Migration attribute,
 * not in file order, and records each applied version so its Up runs only once per database. Every
 * Down throws, so the runner cannot roll back any of these steps.
 */
using FluentMigrator;
using Albezo.DatabaseServices.DBMigrations;
using System;
namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Every class in this file carries the same CPScript tag, so a FluentMigrator runner that
    /// filters by tags includes or skips the whole group together.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220223001716067)]
    public class mPCID_NL60835: Migration 
    {
     /// <summary>
     /// A rollback that has to pass back through this version calls Down and stops on the exception
     /// thrown here.
     /// </summary>
     public override void Down()
            {
             // There is no reverse SQL. Undoing the inserted text takes a new forward migration,
             // not a rollback.
             throw new NotSupportedException();
             }
     /// <summary>
     /// Up is the only member that touches the database, and it issues exactly one Execute.Sql
     /// call.
     /// </summary>
     public override void Up()
            {
            // The positional values, in order, are: the two-letter code, the text id matching the
            // class suffix, the three-letter code, a numeric code, the main text as an N-prefixed
            // SQL literal, an alternate text or the bare null, and an English description. The
            // texts arrive already quoted, so any apostrophe inside one would have to be doubled.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "60835", 
            "NLD", 
            "23", 
            "N'Mijn instellingen'", 
            "null", 
            "Mobility. Preferences")); 
            }
    }
    /// <summary>
    /// This version is the highest in the file. On a database where none of these have run, this
    /// class runs last, even though it is the second class here.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220922164706655)]
    public class mPCID_NL60904: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The main and alternate texts are the same literal here, so both placeholders receive
            // identical SQL.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "60904", 
            "NLD", 
            "23", 
            "N'Aanmelding bij AlbeZo'", 
            "N'Aanmelding bij AlbeZo'", 
            "Enterprise Home Page. Sign in page")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20220223001716088)]
    public class mPCID_NL60960: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The bracketed [Mijn instellingen] is ordinary text inside the literal. Neither
            // string.Format nor SQL treats the brackets specially, because only the template
            // itself is parsed for placeholders.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "60960", 
            "NLD", 
            "14", 
            "N'Om verzoeken te bewerken, moet u een standaard verzoeksjabloon specificeren. Ga naar de [Mijn instellingen] sectie om een standaard verzoeksjabloon in te stellen.'", 
            "null", 
            "Mobility. Requests")); 
            }
    }
    /// <summary>
    /// Versions need not follow the text ids. This one ends in 068, so it runs right after
    /// mPCID_NL60835 (067) and before mPCID_NL61597 (075).
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220223001716068)]
    public class mPCID_NL61594: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "61594", 
            "NLD", 
            "13", 
            "N'Het maximum aantal favorieten is overschreden.'", 
            "null", 
            "Recents list > message when max favorites is exceeded")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20220223001716089)]
    public class mPCID_NL61596: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // mPCID_NL61597 passes the same description, so only the id, text and version tell
            // these two tooltip calls apart.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "61596", 
            "NLD", 
            "22", 
            "N'Aan favorieten toevoegen'", 
            "null", 
            "Recents list > tooltip")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20220223001716075)]
    public class mPCID_NL61597: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "61597", 
            "NLD", 
            "22", 
            "N'Verwijderen uit favorieten'", 
            "null", 
            "Recents list > tooltip")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20220623110414458)]
    public class mPCID_NL63199: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The alternate literal has two spaces after the asterisks, while the main literal has
            // one. string.Format copies both exactly as written.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "63199", 
            "NLD", 
            "21", 
            "N'** Het factureringstarief is gebaseerd op het dagtarief gedeeld door het aantal uren, terwijl de opbrengsten zijn gebaseerd op het deel van het dagtarief.'", 
            "N'**  Het doorbelastingtarief is gebaseerd op het dagtarief gedeeld door het aantal uren, terwijl de opbrengsten zijn gebaseerd op het deel van het dagtarief.'", 
            "Rev rec reports -  note when billing rate is calculated")); 
            }
    }
    /// <summary>
    /// This version sorts below every other version here that begins 20220223, so this class runs
    /// before that whole group.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220223001715824)]
    public class mPCID_NL64201: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The main and alternate texts differ here. mPCID_NL65217 passes this identical pair
            // under its own id.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "64201", 
            "NLD", 
            "5", 
            "N'Verkoper'", 
            "N'Klantmanager'", 
            "Reused (1) New Campaign-Related Opportunities page (2) Opportunity Rollups tab (3) Competition Analysis reports. Heading of column listing the names of sales representatives")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210730111309103)]
    public class mPCID_NL64450: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The fourth value varies across the classes (4, 5, 9, 13, 14, 18, 21, 22, 23, 24, 26
            // and 213). It is passed as an unquoted digit string, so the template decides how it
            // appears in the SQL.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "64450", 
            "NLD", 
            "4", 
            "N'Applicatiemeldingen inschakelen'", 
            "null", 
            "Preferences. Notifications section > check box for enabling notifications on menu bar")); 
            }
    }
    /// <summary>
    /// This version ends in 089, below mPCID_NL64450's 103, so this subsection title runs before
    /// the check-box text in the class above it.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20210730111309089)]
    public class mPCID_NL64451: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "64451", 
            "NLD", 
            "18", 
            "N'E-mailmeldingen'", 
            "null", 
            "Preferences. Notifications section > subsection title")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210615232426732)]
    public class mPCID_NL64883: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // mPCID_NL66108 inserts the same word, Vervaldatum, but under id 66108 and with fourth
            // value 26 instead of 5.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "64883", 
            "NLD", 
            "5", 
            "N'Vervaldatum'", 
            "null", 
            "Customers/Clients. Support Information page. Products/Applications tab. Heading of column listing the expiry date of product availability")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210615232426745)]
    public class mPCID_NL65217: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The arguments match mPCID_NL64201's except for the id and the description, so the
            // two calls differ only in those values.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "65217", 
            "NLD", 
            "5", 
            "N'Verkoper'", 
            "N'Klantmanager'", 
            "Reused (1) Customer/Client profile (2) Opportunity/Candidate Status page (3) Request profile. Heading of column listing the names of sales representatives")); 
            }
    }
    /// <summary>
    /// Its version, ending in 090, is the highest of the 20220223001716 series, so it runs after
    /// the other classes in that series.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220223001716090)]
    public class mPCID_NL66034: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66034", 
            "NLD", 
            "24", 
            "N'Overeenkomst'", 
            "null", 
            "Menu option - [Resource] Match")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20220223001716076)]
    public class mPCID_NL66046: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The text matches mPCID_NL60835's, and so does the fourth value 23. The id,
            // description and version are the only differences.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66046", 
            "NLD", 
            "23", 
            "N'Mijn instellingen'", 
            "null", 
            "User preferences view")); 
            }
    }
    /// <summary>
    /// This version sorts above the whole 20220223001716 series, so it runs after all of those
    /// classes.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20220223153923934)]
    public class mPCID_NL66056: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66056", 
            "NLD", 
            "13", 
            "N'Item is \u00A0<strong>verwijderd</strong>\u00A0 of u hebt er \u00A0<strong>geen toegang</strong>\u00A0 toe.'", 
            "null", 
            "Message on entity profile")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559765)]
    public class mPCID_NL66064: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66064", 
            "NLD", 
            "26", 
            "N'Kosten'", 
            "null", 
            "Short form label - entity profile cards (Budget)")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20211118160444758)]
    public class mPCID_NL66081: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66081", 
            "NLD", 
            "23", 
            "N'Verzoeken'", 
            "null", 
            "Project profile > Requests card title")); 
            }
    }
    /// <summary>
    /// This version, 20210526175000000, is the lowest in the file, so on a fresh database this
    /// class runs before every other class here.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20210526175000000)]
    public class mPCID_NL66089: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66089", 
            "NLD", 
            "9", 
            "N'Human Resources:'", 
            "null", 
            "Customer profile > Phone numbers card > number type")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559763)]
    public class mPCID_NL66101: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // Main and alternate texts differ (Medewerker and Manager). Both are passed as
            // separate N-prefixed literals.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66101", 
            "NLD", 
            "26", 
            "N'Medewerker'", 
            "N'Manager'", 
            "Short form of Sales representative/Client manager on entity profile cards")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210615232426706)]
    public class mPCID_NL66108: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // This is the same text as mPCID_NL64883's, but with fourth value 26 rather than 5.
            // Each call still issues its own SQL for its own id.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66108", 
            "NLD", 
            "26", 
            "N'Vervaldatum'", 
            "null", 
            "Short form of Expiry date on entity profile cards")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559766)]
    public class mPCID_NL66115: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The \" escapes become plain double-quote characters in the formatted string. Unlike
            // single quotes, they need no doubling inside a SQL string literal.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66115", 
            "NLD", 
            "26", 
            "N'Nieuwe items'", 
            "null", 
            "Short form for \"New items\" on Team folders cards  > translate as \"New\"")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559764)]
    public class mPCID_NL66116: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66116", 
            "NLD", 
            "26", 
            "N'Groepsleider'", 
            "null", 
            "Short form for Team folders cards  > translate as \"leader\"")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210615232426719)]
    public class mPCID_NL66119: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66119", 
            "NLD", 
            "26", 
            "N'Toegewezen resource'", 
            "null", 
            "Short form label for request assignee - entity profile cards (Request)")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559767)]
    public class mPCID_NL66127: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66127", 
            "NLD", 
            "18", 
            "N'Configureerbare velden overeenkomsten'", 
            "N'NULL'", 
            "Udf card title for related contracts in customer profile")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559768)]
    public class mPCID_NL66128: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66128", 
            "NLD", 
            "18", 
            "N'Configureerbare velden contactpersonen'", 
            "N'NULL'", 
            "udf card title for contacts in customer profile")); 
            }
    }
    /// <summary>
    /// Versions in the 20210526175000 series alternate. Ids 66130 to 66142 in even steps (suffixes
    /// 002 to 008) run before ids 66129 to 66143 in odd steps (suffixes 011 to 018), whatever the
    /// file order.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20210526175000011)]
    public class mPCID_NL66129: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66129", 
            "NLD", 
            "9", 
            "N'Onkostengoedkeurder:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000002)]
    public class mPCID_NL66130: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The ë in Financiële relies on the N prefix. That prefix makes SQL Server treat the
            // literal as Unicode instead of converting it through a code page.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66130", 
            "NLD", 
            "18", 
            "N'Financiële details'", 
            "null", 
            "Section label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000012)]
    public class mPCID_NL66131: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66131", 
            "NLD", 
            "9", 
            "N'Resources met alleen onkosten:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000003)]
    public class mPCID_NL66132: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66132", 
            "NLD", 
            "4", 
            "N'Resources met taaktoewijzingen mogen onkosten invoeren'", 
            "null", 
            "Check box label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000013)]
    public class mPCID_NL66133: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The two literals differ in one word (Factureerbaar and Doorbelastbaar). The rest of
            // the sentence is repeated in full in each.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66133", 
            "NLD", 
            "4", 
            "N'Resources mogen de status Factureerbaar overschrijven voor onkosten die voor dit project zijn ingevoerd'", 
            "N'Resources mogen de status Doorbelastbaar overschrijven voor onkosten die voor dit project zijn ingevoerd'", 
            "Check box label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000004)]
    public class mPCID_NL66134: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66134", 
            "NLD", 
            "9", 
            "N'Waarde van arbeid:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000014)]
    public class mPCID_NL66135: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66135", 
            "NLD", 
            "9", 
            "N'Waarde van onkosten:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000005)]
    public class mPCID_NL66136: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66136", 
            "NLD", 
            "9", 
            "N'Waarde van overige onkosten:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000015)]
    public class mPCID_NL66137: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66137", 
            "NLD", 
            "9", 
            "N'Goedkeurder voor tijdgoedkeurder:'", 
            "null", 
            "Field label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000006)]
    public class mPCID_NL66138: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66138", 
            "NLD", 
            "18", 
            "N'Tijdgoedkeuring'", 
            "null", 
            "Section label")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000016)]
    public class mPCID_NL66139: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66139", 
            "NLD", 
            "23", 
            "N'Profiel klant'", 
            "null", 
            "Profile title")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000007)]
    public class mPCID_NL66140: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66140", 
            "NLD", 
            "4", 
            "N'Markeren als sjabloon'", 
            "null", 
            "Contract profile > General card > Additional details")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000017)]
    public class mPCID_NL66141: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66141", 
            "NLD", 
            "18", 
            "N'Ondersteuningsdetails'", 
            "null", 
            "Project profile > General card > Support details")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000008)]
    public class mPCID_NL66142: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66142", 
            "NLD", 
            "18", 
            "N'Berekeningen resourcevraag'", 
            "null", 
            "Project profile > General card > Resource demand calculations")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000018)]
    public class mPCID_NL66143: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66143", 
            "NLD", 
            "18", 
            "N'Personeelsafdeling:'", 
            "null", 
            "Project profile > General card > status options section")); 
            }
    }
    /// <summary>
    /// This class carries version 020, and mPCID_NL66145 below it carries 019, so the later class
    /// in the file runs first.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20210526175000020)]
    public class mPCID_NL66144: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66144", 
            "NLD", 
            "23", 
            "N'Profiel overeenkomst'", 
            "null", 
            "Profile title")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000019)]
    public class mPCID_NL66145: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66145", 
            "NLD", 
            "26", 
            "N'Projecten'", 
            "null", 
            "Contract profile summary card field label.")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000021)]
    public class mPCID_NL66146: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66146", 
            "NLD", 
            "26", 
            "N'Bedrag'", 
            "null", 
            "Contract profile summary card field label.")); 
            }
    }
    /// <summary>
    /// Suffixes 035, 036 and 037 sit above the rest of the 20210526175000 series, so this class,
    /// mPCID_NL66149 and mPCID_NL66151 run after the others in that series.
    /// </summary>
    [Tags("CPScript")] 
    [Migration(20210526175000035)]
    public class mPCID_NL66147: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66147", 
            "NLD", 
            "26", 
            "N'Actief'", 
            "null", 
            "Contract profile summary card field label.")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210629152559770)]
    public class mPCID_NL66148: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // This version belongs to the 20210629152559 series (763 to 770), shared with ids
            // 66064, 66101, 66115, 66116, 66127 and 66128. That series runs between the 20210615
            // and 20210730 versions.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66148", 
            "NLD", 
            "26", 
            "N'Voltooid'", 
            "null", 
            "Short form label - Contract profile summary card field label.")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000036)]
    public class mPCID_NL66149: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The alternate literal replaces only the noun (opportuniteit becomes kandidaat). Both
            // keep the trailing colon inside the quotes.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66149", 
            "NLD", 
            "18", 
            "N'Oorspronkelijke opportuniteit:'", 
            "N'Oorspronkelijke kandidaat:'", 
            "Project profile > General card > Additional details")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000023)]
    public class mPCID_NL66150: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The ÿxÿ marker and the <b> tags are passed verbatim inside the literal. According to
            // the description, the marker is later replaced with the workflow type.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66150", 
            "NLD", 
            "213", 
            "N'<b>ÿxÿ</b> is aan u toegewezen'", 
            "null", 
            "Workflow Notification.  ÿxÿ = different type of workflows (Request, Project, Resource request, Opportunity)")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000037)]
    public class mPCID_NL66151: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // The <b> markup inside the subject is stored as literal characters. Nothing in this
            // call escapes or interprets it.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66151", 
            "NLD", 
            "213", 
            "N'U hebt <b>afgewezen onkosten</b>'", 
            "null", 
            "Notification subject for Rejected Expense.  To be displayed in new notification list (bell icon).")); 
            }
    }
    [Tags("CPScript")] 
    [Migration(20210526175000024)]
    public class mPCID_NL66152: Migration 
    {
     public override void Down()
            {
             throw new NotSupportedException();
             }
     public override void Up()
            {
            // Although it is the last class in the file, its version suffix 024 places it among
            // the earlier migrations of the 20210526175000 series.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, 
            "NL", 
            "66152", 
            "NLD", 
            "13", 
            "N'U hebt <b>tijdgegevens die nog niet zijn ingediend</b>'", 
            "null", 
            "Notification subject for Unsubmitted time.  To be displayed in new notification list (bell icon).")); 
            }
    }
}
