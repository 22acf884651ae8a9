/*
 * Defines one FluentMigrator migration per French UI text entry, each as its own class with no
 * shared state. Every Up formats the shared PageContentTemplate, imported statically from
 * MigrationHelper, with seven strings and runs the resulting SQL through Execute.Sql. The seven
 * arguments are, in order: the letter F, a numeric id matching the class name's suffix, FRA, a
 * second numeric string, a Unicode SQL literal holding the text, either a second literal or the
 * bare word null, and an English note on where the text appears. FluentMigrator applies the
 * classes by the number in their Migration attribute, not by their order in this file, so several
 * run out of textual order.
 */
using System;
using FluentMigrator;
using static Albezo.DatabaseServices.DBMigrations.MigrationHelper;
namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// FluentMigrator uses the Tags attribute to filter which migrations a tagged runner picks up.
    /// The Migration number is the version recorded once the class is applied, so editing it makes
    /// the runner treat the class as new and unapplied. Every class here needs a distinct number.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059847)] // mPCID_F66566
    public class mPCID_F66566 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// FluentMigrator runs Up once per database and records the version afterwards, so this
        /// statement is not executed again on later runs while that version row stays.
        /// </summary>
        public override void Up()
        {
            // string.Format fills placeholders {0} to {6} of the template with these seven strings
            // in order. A placeholder index of seven or more in the template would throw
            // FormatException. The text argument already carries its quotes and N prefix, and the
            // missing second text is the bare word null rather than a quoted string.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66566", "FRA", "26", "N'Début'", "null", "Request > Tasks Card > short form of Planned start"));
        }
    }

    /// <summary>
    /// Version 20211125130059837 is lower than the previous class's 20211125130059847, so
    /// FluentMigrator applies F66567 before F66566 even though it appears second.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059837)] // mPCID_F66567
    public class mPCID_F66567 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66567", "FRA", "22", "N'Début planifié'", "null", "Request > Tasks Card > label tool tip"));
        }
    }

    /// <summary>
    /// Versions jump to the 20220223 range here, so this class and the following ones up to F66575
    /// run after both 20211125 classes.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220223153923955)] // mPCID_F66568
    public class mPCID_F66568 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66568", "FRA", "9", "N'Phase du projet\u00A0:'", "null", "Project > General card > Project phase field"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923961)] // mPCID_F66569
    public class mPCID_F66569 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // F66569 and F66570 share one description but have separate ids, so each text is
            // stored as its own entry.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66569", "FRA", "20", "N'Rejeter'", "null", "Contract limits card - legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923970)] // mPCID_F66570
    public class mPCID_F66570 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66570", "FRA", "20", "N'Afficher un avertissement'", "null", "Contract limits card - legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923973)] // mPCID_F66571
    public class mPCID_F66571 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Both text slots are filled here. The sixth argument carries N'Non imputable' in
            // place of the null used by most classes.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66571", "FRA", "4", "N'Non facturable'", "N'Non imputable'", "Project/Contract > General card > flag"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923990)] // mPCID_F66572
    public class mPCID_F66572 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The N prefix makes the literal a Unicode string in SQL Server, so letters such as é
            // and ê are not passed through a non-Unicode code page.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66572", "FRA", "24", "N'Afficher les évaluations des enquêtes'", "null", "Entity profiles > Actions menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923993)] // mPCID_F66573
    public class mPCID_F66573 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Like F66571, this class supplies a second text, N'Projet candidat', instead of null.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66573", "FRA", "7", "N'Opportunité'", "N'Projet candidat'", "List view search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923996)] // mPCID_F66574
    public class mPCID_F66574 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Only the first text slot is used here. The sixth argument is null even though F66573
            // fills it for a neighbouring search option.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66574", "FRA", "7", "N'Projet'", "null", "List view search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923999)] // mPCID_F66575
    public class mPCID_F66575 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66575", "FRA", "17", "N'Rechercher un profil'", "null", "List view search - help text in search box"));
        }
    }

    /// <summary>
    /// Version 20220519120117514 places F66576 after every 20220322 class below, although its id
    /// sits between F66575 and F66577.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117514)] // mPCID_F66576
    public class mPCID_F66576 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The ÿxÿ marker is copied unchanged into the French text after a no-break space,
            // matching the marker named in the description argument.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66576", "FRA", "17", "N'Résultats\u00A0: ÿxÿ'", "null", "List view search - number of search results, ÿxÿ = number"));
        }
    }

    /// <summary>
    /// The 20220322 versions alternate between two runs. For example, F66577 has version …776 and
    /// F66578 has …761, so F66578 is applied first. Even ids F66578 to F66604 (…761 to …774) run
    /// first, then odd ids F66577 to F66603 (…776 to …789), then F66606, F66608 and F66610 (…790 to
    /// …792), and finally F66605, F66607 and F66609 (…793 to …795).
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220322121618776)] // mPCID_F66577
    public class mPCID_F66577 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The two text slots follow the two terms named in the description: invoices in the
            // fifth argument and cross charges in the sixth.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66577", "FRA", "7", "N'Toutes les factures'", "N'Toutes les imputations'", "Invoices list view - view option, invoices (PSA)/ cross charges (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618761)] // mPCID_F66578
    public class mPCID_F66578 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The same text N'État' is stored again under F66596 and F66601. Each id is an
            // independent row, so changing one does not change the others.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66578", "FRA", "5", "N'État'", "null", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618777)] // mPCID_F66579
    public class mPCID_F66579 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // A second text is supplied here, pairing Entité de facturation with Structure de
            // coûts.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66579", "FRA", "5", "N'Entité de facturation'", "N'Structure de coûts'", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618762)] // mPCID_F66580
    public class mPCID_F66580 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66580", "FRA", "5", "N'Montant'", "null", "Invoice listview header for the total invoice/credit note amount"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618778)] // mPCID_F66581
    public class mPCID_F66581 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Only one text is given, so the sixth argument is null.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66581", "FRA", "5", "N'Mise à jour le'", "null", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618763)] // mPCID_F66582
    public class mPCID_F66582 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // This class and the ones up to F66591 all carry the same legend description. Only the
            // id and the text tell them apart.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66582", "FRA", "20", "N'Approuvée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618779)] // mPCID_F66583
    public class mPCID_F66583 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66583", "FRA", "20", "N'Archivée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618764)] // mPCID_F66584
    public class mPCID_F66584 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66584", "FRA", "20", "N'Validée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618780)] // mPCID_F66585
    public class mPCID_F66585 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66585", "FRA", "20", "N'Créditée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618765)] // mPCID_F66586
    public class mPCID_F66586 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66586", "FRA", "20", "N'Provisoire'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618781)] // mPCID_F66587
    public class mPCID_F66587 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66587", "FRA", "20", "N'Réglée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618766)] // mPCID_F66588
    public class mPCID_F66588 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66588", "FRA", "20", "N'Partiellement réglée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618782)] // mPCID_F66589
    public class mPCID_F66589 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66589", "FRA", "20", "N'Approbation en attente'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618767)] // mPCID_F66590
    public class mPCID_F66590 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The no-break space between niveau and 2 keeps the digit on the same line as its
            // noun.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66590", "FRA", "20", "N'Approbation de niveau\u00A02 en attente'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618783)] // mPCID_F66591
    public class mPCID_F66591 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66591", "FRA", "20", "N'Envoyée'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618768)] // mPCID_F66592
    public class mPCID_F66592 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // This is the first of the request list view column headings, which run through
            // F66598.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66592", "FRA", "5", "N'Type'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618784)] // mPCID_F66593
    public class mPCID_F66593 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66593", "FRA", "5", "N'Niveau de priorité'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618769)] // mPCID_F66594
    public class mPCID_F66594 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The text is an ordinary N'…' literal with no second text, so the sixth argument is
            // null.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66594", "FRA", "5", "N'Description brève'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618785)] // mPCID_F66595
    public class mPCID_F66595 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66595", "FRA", "5", "N'Affectation'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618770)] // mPCID_F66596
    public class mPCID_F66596 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66596", "FRA", "5", "N'État'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618786)] // mPCID_F66597
    public class mPCID_F66597 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Both slots hold N'Client'. The description names two English terms, but the French
            // uses one word for both, so the second slot is filled rather than left null.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66597", "FRA", "5", "N'Client'", "N'Client'", "Request list view > column heading,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618771)] // mPCID_F66598
    public class mPCID_F66598 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The doubled apostrophe in d''émission is SQL's escape for one quote inside a
            // literal. A single quote would end the literal early and break the generated
            // statement.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66598", "FRA", "5", "N'Date d''émission'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618787)] // mPCID_F66599
    public class mPCID_F66599 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // This begins the search options of the request list view. Some of its texts repeat
            // column headings above but are stored under new ids.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66599", "FRA", "7", "N'Requête'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618772)] // mPCID_F66600
    public class mPCID_F66600 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // N'Affectation' also appears under F66595. Each id is formatted and executed
            // separately.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66600", "FRA", "7", "N'Affectation'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618788)] // mPCID_F66601
    public class mPCID_F66601 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66601", "FRA", "7", "N'État'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618773)] // mPCID_F66602
    public class mPCID_F66602 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // As with F66597, both slots carry N'Client' for the two terms in the description.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66602", "FRA", "7", "N'Client'", "N'Client'", "Request list view > search option,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618789)] // mPCID_F66603
    public class mPCID_F66603 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66603", "FRA", "20", "N'Critique'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618774)] // mPCID_F66604
    public class mPCID_F66604 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The capital É is outside plain ASCII, so it relies on the N prefix like the other
            // accented texts.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66604", "FRA", "20", "N'Élevé'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618793)] // mPCID_F66605
    public class mPCID_F66605 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Version …793 is above …790 to …792, so F66605 runs after F66606, F66608 and F66610
            // despite its lower id.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66605", "FRA", "20", "N'Moyen'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618790)] // mPCID_F66606
    public class mPCID_F66606 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66606", "FRA", "20", "N'Faible'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618794)] // mPCID_F66607
    public class mPCID_F66607 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66607", "FRA", "20", "N'Niveau de priorité personnalisé'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618791)] // mPCID_F66608
    public class mPCID_F66608 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // F66608 and F66609 are the two view options of the request list. Each has its own
            // version, …791 and …795.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66608", "FRA", "7", "N'Toutes les requêtes'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618795)] // mPCID_F66609
    public class mPCID_F66609 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66609", "FRA", "7", "N'Mes requêtes'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220322121618792)] // mPCID_F66610
    public class mPCID_F66610 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The second text also escapes its apostrophe by doubling it, in de l''imputation,
            // because both slots are inserted as SQL literals.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66610", "FRA", "5", "N'Date de la facture'", "N'Date de l''imputation'", "Invoice list view > column header  ÿxÿ = Invoice (PSA)/Cross charge (ITD)"));
        }
    }

    /// <summary>
    /// F66611 to F66618 use the 20220519 range, where the versions alternate between …514 to …517
    /// and …525 to …531. F66612 (…515) therefore runs before F66611 (…525), and the full order
    /// after F66576 is F66612, F66614, F66616, F66611, F66613, F66615, F66617, F66618.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117525)] // mPCID_F66611
    public class mPCID_F66611 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The text starts with an accented capital and has no second text, so the sixth
            // argument is null.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66611", "FRA", "10", "N'Activités'", "null", "Time sheet > Task list header"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117515)] // mPCID_F66612
    public class mPCID_F66612 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // F66612 and F66613 share a description and differ only in id and text.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66612", "FRA", "9", "N'Tâches actives'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117526)] // mPCID_F66613
    public class mPCID_F66613 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66613", "FRA", "9", "N'Tâches terminées'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117516)] // mPCID_F66614
    public class mPCID_F66614 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // This is placeholder text for a search box, given like any other label as one N'…'
            // literal.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66614", "FRA", "17", "N'Rechercher une activité'", "null", "Time sheet > Task list  > search box placeholder text"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117527)] // mPCID_F66615
    public class mPCID_F66615 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(PageContentTemplate, "F", "66615", "FRA", "9", "N'Temps hors projet'", "null", "Time sheet > Task list  > non-project task (if task description is empty, will display at second row)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117517)] // mPCID_F66616
    public class mPCID_F66616 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // N'Requêtes' differs from the singular N'Requête' under F66599. The two are separate
            // ids.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66616", "FRA", "7", "N'Requêtes'", "null", "Time sheet > display options"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117528)] // mPCID_F66617
    public class mPCID_F66617 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Aujourd''hui contains a doubled apostrophe, which SQL reads as one quote inside the
            // literal.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66617", "FRA", "3", "N'Aujourd''hui'", "null", "Time sheet > button on calendar to move to current date"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117531)] // mPCID_F66618
    public class mPCID_F66618 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Version 20220519120117531 is the highest in this set, so F66618 is applied after
            // every other class here.
            Execute.Sql(string.Format(PageContentTemplate, "F", "66618", "FRA", "4", "N'Volet de détails'", "null", "Time sheet > toggle switch to display Details panel"));
        }
    }
}
