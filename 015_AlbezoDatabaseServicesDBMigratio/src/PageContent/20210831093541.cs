using Albezo.DatabaseServices.DBMigrations;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// PC1.0.0.0_F66393: New page content - Résource > Carte de l'historique du projet > Titre de la colonne
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541017)]
    public class mPCID_F66393 : Migration
    {
        /// <summary>
        /// Rolling back past this version stops with this exception, because the step has no undo.
        /// Any rollback target must stay at or above the highest version applied from this file.
        /// </summary>
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// FluentMigrator runs steps by the number in the Migration attribute, not by where the
        /// class sits in the file. This step's number is lower than the one below it, but higher
        /// than several further down, so it runs after them.
        /// </summary>
        public override void Up()
        {
            // The arguments fill the template's placeholders in order. The fifth and sixth are
            // pasted into the SQL as written, so each needs its own N'...' quoting, and an
            // apostrophe inside the text is doubled. For example, "d''activité" is stored as
            // "d'activité". A single apostrophe would end the literal early and break the
            // statement.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66393", "FRA", "5", "N'Secteur d''activité'", "N'Type de département'", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66394: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541033)]
    public class mPCID_F66394 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The version number ends in 033, yet this class comes second in the file. The run order
        /// follows the numbers, so the step with version ...018 runs before this one.
        /// </summary>
        public override void Up()
        {
            // The sixth argument is the bare word null with no quotes. After formatting, the SQL
            // gets a NULL variant instead of a text containing "null". Writing "N'null'" would
            // store the four letters.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66394", "FRA", "5", "N'Projet'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66395: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541018)]
    public class mPCID_F66395 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The area argument is given as text, "5", and lands in the SQL unquoted. It must stay a
        /// bare number, or the statement's value type changes.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66395", "FRA", "5", "N'Classification de projet'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66396: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541034)]
    public class mPCID_F66396 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66396", "FRA", "5", "N'État actuel'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66397: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541019)]
    public class mPCID_F66397 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Every step here uses the same first and third arguments, "F" and "FRA". Only the second
        /// argument, the number, tells the rows apart. That number matches the one in the class
        /// name, so the two must change together.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66397", "FRA", "5", "N'Valeur du projet'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66398: New page content - Ressource > Carte de l'historique du projet > Titre de la colonne
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541044)]
    public class mPCID_F66398 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // The variant here is a different word from the main text. A null variant, by
            // contrast, stores no alternative at all.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66398", "FRA", "5", "N'Facturable'", "N'Imputable'", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66399: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644911)]
    public class mPCID_F66399 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// This step's version starts with a later stamp than its neighbours, so it runs after all
        /// the ...093541... steps in this file, whatever its place among them.
        /// </summary>
        public override void Up()
        {
            // The last argument is a plain note, not SQL text. It has no N prefix and no doubled
            // apostrophes, so the template must supply its own quotes. An apostrophe added here
            // would need doubling by hand.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66399", "FRA", "5", "N'Dernière activité'", "null", "Resource > Project history card > column heading > date of last task assignment activity"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66400: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541045)]
    public class mPCID_F66400 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The main text and the variant are the same string. Both are still stored, rather than
        /// leaving the variant null.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66400", "FRA", "5", "N'Intervenant'", "N'Intervenant'", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66401: New page content - Resource > Project history card > column heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210831093541021)]
    public class mPCID_F66401 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66401", "FRA", "5", "N'Fonction'", "null", "Resource > Project history card > column heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66402: New page content - Project > Finance card title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220223153923952)]   
    public class mPCID_F66402 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// This version's stamp is later than every other in the file, so this step runs last of
        /// all, even though it sits in the middle.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66402", "FRA", "23", "N'Finances'", "null", "Project > Finance card title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66500: New page content - Request > Actions menu option
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644923)]   
    public class mPCID_F66500 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The doubled apostrophe in "l''historique" stores one apostrophe. The note's wording
        /// differs from the summary above, but only the note argument reaches the database.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66500", "FRA", "24", "N'Mettre à jour l''historique'", "null", "Request > Actions menu options"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66524: New Page Content - Le partenaire > Carte des bureaux de travail > Laisser la case à cocher Modifiable pour le temps de requête libellé
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210730111309219)]
    public class mPCID_F66524 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Of all the steps here, this one has the earliest version, so it runs first. Its summary
        /// text is in French while its note is in English, and only the note is stored.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66524", "FRA", "4", "N'Modifiable pour le temps de requête'", "null", "Contract > Work locations card > enabled check box label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66525: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644912)]   
    public class mPCID_F66525 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// A field label keeps its trailing " :" inside the literal, so the colon and the space
        /// before it belong to the stored text.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66525", "FRA", "9", "N'Requête d''origine :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66526: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644924)]   
    public class mPCID_F66526 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66526", "FRA", "9", "N'Description brève :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66527: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644915)]   
    public class mPCID_F66527 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66527", "FRA", "9", "N'Émetteur :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66528: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644927)]   
    public class mPCID_F66528 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The main text and the variant are identical, so both columns get the same label.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66528", "FRA", "9", "N'Client :'", "N'Client :'", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66529: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644916)]   
    public class mPCID_F66529 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The note contains the marker ÿxÿ exactly as written, followed by two product readings.
        /// It is stored verbatim, so the marker must not be changed when editing.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66529", "FRA", "9", "N'Contrat :'", "N'Programme :'", "Request/Resource request > General card field ; ÿxÿ = Contract (PSA)/Initiative (PPM)"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66530: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644928)]   
    public class mPCID_F66530 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Version ...928 runs after ...927 from the step above, but ...916 and ...917 from nearby
        /// classes run earlier still. Adding a new step means picking a number that does not clash
        /// with any of these.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66530", "FRA", "9", "N'Projet :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66531: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644917)]   
    public class mPCID_F66531 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66531", "FRA", "9", "N'Date de résolution :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66532: New page content - Request > General card > section title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644929)]   
    public class mPCID_F66532 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The area number here is 18, not 9, even though the screen is the same General card. A
        /// section title uses a different area than a field label.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66532", "FRA", "18", "N'Détails de la requête'", "null", "Request > General card > section title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66533: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644932)]   
    public class mPCID_F66533 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The same French text is stored again further down under 66551, with a different note.
        /// The rows stay separate because their numbers differ.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66533", "FRA", "9", "N'Ressource affectée :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66534: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644945)]   
    public class mPCID_F66534 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// This is version ...945, which runs after ...933 through ...937 from the classes that
        /// follow it in the file.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66534", "FRA", "9", "N'Catégorie :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66535: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644933)]   
    public class mPCID_F66535 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66535", "FRA", "9", "N'Sous-catégorie :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66536: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644946)]   
    public class mPCID_F66536 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The main text and the variant each escape their apostrophe by doubling it. Each must
        /// stay a complete N'...' literal.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66536", "FRA", "9", "N'Service d''assistance :'", "N'Centre d''opérations :'", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66537: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644934)]   
    public class mPCID_F66537 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66537", "FRA", "9", "N'Responsable :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66538: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644947)]   
    public class mPCID_F66538 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// "SLA" is stored exactly as written, inside the French text.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66538", "FRA", "9", "N'Accord SLA :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66539: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644935)]   
    public class mPCID_F66539 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66539", "FRA", "9", "N'Réponse (heures) :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66540: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644948)]   
    public class mPCID_F66540 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66540", "FRA", "9", "N'Résolution (heures) :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66541: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644936)]   
    public class mPCID_F66541 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66541", "FRA", "9", "N'Signalisation (heures) :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66542: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644949)]   
    public class mPCID_F66542 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66542", "FRA", "9", "N'Élément d''actif :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66543: New page content - Request > General card > field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644937)]   
    public class mPCID_F66543 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The character "º" in the label depends on the N prefix, which makes this a Unicode
        /// literal. Without it, the character could be lost on a non-Unicode code page.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66543", "FRA", "9", "N'Nº de référence :'", "null", "Request > General card > field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66544: New page content - Request > General card > checkbox
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644950)]   
    public class mPCID_F66544 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// This check-box label uses area 4, the same as the other check-box and flag texts here.
        /// Field labels on the same card use 9.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66544", "FRA", "4", "N'Requête suspendue'", "null", "Request > General card > check box"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66545: New page content - Request profile title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644938)]   
    public class mPCID_F66545 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Profile and card titles here use area 23, while card and section titles elsewhere use
        /// 18. The note shows which kind each one is.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66545", "FRA", "23", "N'Profil de la requête'", "null", "Request profile title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66546: New page content - Request > Additional information card title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644953)]   
    public class mPCID_F66546 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66546", "FRA", "18", "N'Description supplémentaire'", "null", "Request > Additional information card title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66547: New page content - Request > Additional information card field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644939)]
    public class mPCID_F66547 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66547", "FRA", "9", "N'Détails :'", "null", "Request > Additional information card field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66548: New page content - Request > Additional information card field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644954)]   
    public class mPCID_F66548 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66548", "FRA", "9", "N'Motif :'", "null", "Request > Additional information card field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66549: New page content - Request > Additional information card field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644940)]   
    public class mPCID_F66549 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66549", "FRA", "9", "N'Résolution :'", "null", "Request > Additional information card field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66550: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644955)]
    public class mPCID_F66550 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The note ends with the same ÿxÿ marker as other resource-request steps, stored verbatim.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66550", "FRA", "9", "N'Ressource requise :'", "null", "Resource request > General card field; ÿxÿ = resource"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66551: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644958)]
    public class mPCID_F66551 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The French text is the same as step 66533's. This step's note sets it in the
        /// resource-request screen, and its number keeps the row separate.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66551", "FRA", "9", "N'Ressource affectée :'", "null", "Resource request > General card field; ÿxÿ = resource"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66552: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644961)]
    public class mPCID_F66552 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66552", "FRA", "9", "N'Responsable de ressources :'", "null", "Resource request > General card field; ÿxÿ = resource"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66553: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644959)]
    public class mPCID_F66553 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66553", "FRA", "9", "N'Département :'", "null", "Resource request > General card field; ÿxÿ = Workgroup"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66554: New Page content: Request > Summary section heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644962)]
    public class mPCID_F66554 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Summary headings and labels use area 26. This step's version ...962 runs after ...960,
        /// the next class's version.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66554", "FRA", "26", "N'État'", "null", "Request > Summary section heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66555: New Page content: Request > Summary section heading
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644960)]
    public class mPCID_F66555 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66555", "FRA", "26", "N'Requête'", "null", "Request > Summary section heading"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66556: New Page content: Request > Summary section field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644963)]
    public class mPCID_F66556 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The variant swaps "facturation" for "imputation". Its doubled apostrophe must stay
        /// inside the variant's own literal.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66556", "FRA", "26", "N'Type de facturation'", "N'Type d''imputation'", "Request > Summary section field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66557: New Page content: Request > Summary section field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644964)]
    public class mPCID_F66557 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66557", "FRA", "26", "N'Émission'", "null", "Request > Summary section field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66558: New Page content: Request > Summary section field label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644967)]
    public class mPCID_F66558 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66558", "FRA", "26", "N'Émetteur'", "null", "Request > Summary section field label"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66559: New Page content: Resource request profile title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20210924225644965)]
    public class mPCID_F66559 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66559", "FRA", "23", "N'Profil de la demande de ressource'", "null", "Resource request profile title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66560: New page content
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059831)]
    public class mPCID_F66560 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The versions in this group start with a stamp from later than the request-card steps, so
        /// the group runs after all of them. Within the group, the order is ...831, ...832, ...834,
        /// ...835, ...836, ...846.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66560", "FRA", "18", "N'Accès aux requêtes'", "null", "Project > Access card > Request access section"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66561: New page content - Project > Access card > Request access > label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059834)]
    public class mPCID_F66561 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The text is long, and the note calls it a read-only field while the area is 4, which is
        /// also used for check boxes. Any column length limit in the table applies to this text.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66561", "FRA", "4", "N'Ignorer la restriction d''accès aux requêtes de projets'", "null", "Project > Access card > Request access > read-only field"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66562: New page content - Projects > General card > flag indicates MSP linked project
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059832)]
    public class mPCID_F66562 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// "MSP" is stored as written, inside the literal.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66562", "FRA", "4", "N'MSP lié'", "null", "Projects > General card > flag indicates MSP linked project"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66563: New page content - Request > Tasks Card title
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059835)]
    public class mPCID_F66563 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66563", "FRA", "23", "N'Tâches'", "null", "Request > Tasks Card title"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66564: New page content - Request > Tasks Card label
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059846)]
    public class mPCID_F66564 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// "Fin" is the short form of the planned-finish label. Its full form, under 66565, uses
        /// area 22 for the tool tip.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66564", "FRA", "26", "N'Fin'", "null", "Request > Tasks Card > short form of Planned finish"));
        }
    }

    /// <summary>
    /// PC1.0.0.0_F66565: New page content - Request > Tasks Card > label tool tip 
    /// </summary>
    [Tags("CPScript")]
    [Migration(20211125130059836)]
    public class mPCID_F66565 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Version ...836 runs before ...846 from the step above, so the tool-tip text is stored
        /// before the short label.
        /// </summary>
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "F", "66565", "FRA", "22", "N'Fin planifiée'", "null", "Request > Tasks Card > label tool tip"));
        }
    }

}
