/*
 * Adds Portuguese (Brazil) page-content rows under the BRA code, with one FluentMigrator migration
 * class for each label id from P66141 to P66159. Each Up fills MigrationHelper.PageContentTemplate
 * with seven positional arguments and executes the resulting SQL. The arguments are the "P"
 * prefix, the id, BRA, a numeric code, the label as an N'' literal, a second wording or the bare
 * word null, and an English description. Each Down is empty. The runner orders these migrations by
 * the version in MigrationAttribute, not by their place in the file, and skips any version it has
 * already recorded as applied.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// this is 2021.2 release.
    /// Page content data to set up new Portuguese (Brazil) language pack labels.
    /// </summary>

    #region New Brasil labels
    [Tags("CPScript"), MigrationAttribute(20210526175000227)]
    public class mPCID_P66141 : Migration
    {
        /// <summary>
        /// Down has no body, so rolling this version back runs no SQL and leaves the row written by
        /// Up in place. A later migrate-up would execute the template again for the same id.
        /// </summary>
        public override void Down()
        {
        }

        /// <summary>
        /// Up runs when the runner reaches version 20210526175000227. That is after mPCID_P66142
        /// (...215) further down, so file order does not decide which label is written first.
        /// </summary>
        public override void Up()
        {
            // The label arrives already wrapped as N'...', so it reaches the SQL as a Unicode
            // literal and keeps its accented characters. The sixth argument is the bare word null
            // rather than a quoted string, so it reads as SQL NULL wherever the template inlines
            // it. Any single quote inside a label would have to be doubled.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66141", "BRA", "18", "N'Detalhes do suporte'", "null", "Project profile > General card > Support details"));
        }
    }
    /// <summary>
    /// Suffix ...215 is the lowest in this file, so this label is applied before every other one
    /// here. Each version must also differ from every other migration version in the assembly,
    /// because FluentMigrator rejects duplicates.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210526175000215)]
    public class mPCID_P66142 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66142", "BRA", "18", "N'Cálculos da demanda de recursos'", "null", "Project profile > General card > Resource demand calculations"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000228)]
    public class mPCID_P66143 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66143", "BRA", "18", "N'Departamento do nível de staff'", "null", "Project profile > General card > status options section"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000216)]
    public class mPCID_P66144 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66144", "BRA", "23", "N'Perfil do compromisso'", "null", "Profile title"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000229)]
    public class mPCID_P66145 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // P66145 to P66147 share the fourth value 26 with P66148. Their versions (...229,
            // ...217, ...230) are not consecutive, so other labels are applied between them.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66145", "BRA", "26", "N'Projetos'", "null", "Contract profile summary card field label."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000217)]
    public class mPCID_P66146 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66146", "BRA", "26", "N'Valor'", "null", "Contract profile summary card field label."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000230)]
    public class mPCID_P66147 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66147", "BRA", "26", "N'Ativo'", "null", "Contract profile summary card field label."));
        }
    }

    /// <summary>
    /// This version begins 20210629, above every 20210526 version in the file. P66148 is therefore
    /// applied after P66149 to P66159 even though it sits between them, falling between P66168
    /// (...091) and P66163 (...098) in the contract profile file.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210629152560097)]
    public class mPCID_P66148 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66148", "BRA", "26", "N'Concluído'", "null", "Short form label - Contract profile summary card field label."));
        }
    }

    [Tags("CPScript"), MigrationAttribute(20210526175000231)]
    public class mPCID_P66149 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This is the first class here whose sixth argument is a second N'' wording instead of
            // null, so the template gets two Unicode texts for the same id.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66149", "BRA", "18", "N'Oportunidade originária:'", "N'Anteprojeto originário:'", "Project profile > General card > Additional details"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000219)]
    public class mPCID_P66150 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The <b> tags and the ÿxÿ marker are part of the stored text and pass to the template
            // unchanged. The description argument records that the marker stands for the workflow
            // type.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66150", "BRA", "213", "N'<b>ÿxÿ</b> foi atribuído(a) a você'", "null", "Workflow Notification.  ÿxÿ = different type of workflows (Request, Project, Resource request, Opportunity)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000232)]
    public class mPCID_P66151 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66151", "BRA", "213", "N'Você tem <b>despesas rejeitadas</b>'", "null", "Notification subject for Rejected Expense.  To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000220)]
    public class mPCID_P66152 : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66152", "BRA", "13", "N'Você tem <b>entradas de tempo não submetidas</b>'", "null", "Notification subject for Unsubmitted time.  To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000233)]
    public class mPCID_P66153 : Migration
    {

        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66153", "BRA", "13", "N'Você tem <b>entradas de tempo rejeitadas</b>'", "null", "Notification subject for Rejected time.  To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000221)]
    public class mPCID_P66154 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66154", "BRA", "13", "N'Você tem <b>relatórios de despesas a aprovar</b>'", "null", "Notification subject for Expense report approval.  To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000234)]
    public class mPCID_P66155 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66155", "BRA", "13", "N'Você tem <b>notas de crédito a aprovar</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000222)]
    public class mPCID_P66156 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The two wordings differ only in faturas versus cobranças. The description ties the
            // first to PSA and the second to PPM.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66156", "BRA", "213", "N'Você tem <b>faturas a aprovar</b>'", "N'Você tem <b>cobranças a aprovar</b>'", "Notification: invoices (PSA)/ cross charges (PPM)"));
        }
    }
    /// <summary>
    /// Version ...245 sorts after mPCID_P66160 (...235) and before mPCID_P66161 (...250) in the
    /// archival file, so the two files' migrations interleave when applied.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210526175000245)]
    public class mPCID_P66157 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66157", "BRA", "13", "N'Você tem <b>relatórios de despesas rejeitados</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000223)]
    public class mPCID_P66158 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66158", "BRA", "13", "N'Você tem <b>relatórios de despesas não submetidos</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210526175000246)]
    public class mPCID_P66159 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Version ...246 is applied after mPCID_P66157 (...245) and before mPCID_P66161
            // (...250), which makes this the last label of this region to be written.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66159", "BRA", "22", "N'Margem do orçamento'", "null", "Project profile - summary card - label - tooltip"));
        }
    }

    #endregion
}
