/*
 * Each class below is one FluentMigrator migration whose Up fills the shared
 * MigrationHelper.PageContentTemplate with seven positional arguments and passes the resulting SQL
 * to Execute.Sql, one statement per class. The arguments are the letter P, a content ID that
 * matches the class name, the code BRA, a small number, a Portuguese text, an alternative text or
 * the word null, and an English description of where the text appears. The classes share no state.
 * The runner finds them through the Migration attribute and applies them in ascending version
 * order, not in the order they appear here. Every Down is empty, so rolling these versions back
 * runs no SQL.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Every class here carries the same tag, so a run filtered by tags takes or leaves the whole
    /// set together. A new entry copied from these needs the same tag to run with them.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220223153923957L)]
    public class mPCID_P66568 : Migration
    {
        /// <summary>
        /// Down is empty in every class. Rolling back past this version removes it from the applied
        /// list without running any SQL, so nothing Up did is reversed.
        /// </summary>
        public override void Down()
        {
        }

        public override void Up()
        {
            // string.Format substitutes the seven arguments into placeholders {0} to {6} of the
            // shared template. A template that refers to a higher index would throw
            // FormatException here, while unused arguments are dropped. The Portuguese text is
            // passed already wrapped as N'...', the T-SQL Unicode literal form, and nothing here
            // escapes it, so an apostrophe inside such a text would have to be doubled by hand.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66568", "BRA", "9", "N'Fase de projeto:'", "null", "Project > General card > Project phase field"));
        }
    }
    
    [Tags("CPScript")]
    [Migration(20220223153923963L)]
    public class mPCID_P66569 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The fourth argument follows the kind of place named in the description. Legend items
            // here and further down pass 20, list view column headings pass 5, and search and view
            // options pass 7. It is passed as plain text with no check.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66569", "BRA", "20", "N'Rejeitar'", "null", "Contract limits card - legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923966L)]
    public class mPCID_P66570 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66570", "BRA", "20", "N'Avisar'", "null", "Contract limits card - legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923975L)]
    public class mPCID_P66571 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Here the fifth argument holds a second N literal instead of null, which gives this
            // content ID an alternative text next to the main one. Entries without an alternative
            // pass the bare word null, in the same unquoted form as the N literals.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66571", "BRA", "4", "N'Não faturável'", "N'Não cobrável'", "Project/Contract > General card > flag"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923978L)]
    public class mPCID_P66572 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66572", "BRA", "24", "N'Exibir resultados de pesquisas'", "null", "Entity profiles > Actions menu item"));
        }
    }
    
    [Tags("CPScript")]
    [Migration(20220223153923981L)]
    public class mPCID_P66573 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66573", "BRA", "7", "N'Oportunidade'", "N'Anteprojeto'", "List view search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923984L)]
    public class mPCID_P66574 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66574", "BRA", "7", "N'Projeto'", "null", "List view search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220223153923987L)]
    public class mPCID_P66575 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66575", "BRA", "17", "N'Localizar perfil'", "null", "List view search - help text in search box"));
        }
    }

    /// <summary>
    /// A second batch starts at version 20220324132339287, and from here on versions no longer rise
    /// with the content ID. By version, the order is 66576 (…287), 66578 (…288), 66580 (…289),
    /// 66577 (…291), 66579 (…292) and so on. Each Up issues one statement built only from its own
    /// arguments, so no entry reads values from another.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220324132339287L)]
    public class mPCID_P66576 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The text keeps the token ÿxÿ verbatim, and the description marks it as the place for
            // the result count. The N prefix keeps these characters as Unicode instead of
            // narrowing them to a code page, so the token reaches the database unchanged.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66576", "BRA", "17", "N'Resultados: ÿxÿ'", "null", "List view search - number of search results, ÿxÿ = number"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339291L)]
    public class mPCID_P66577 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66577", "BRA", "7", "N'Todas as faturas'", "N'Todas as cobranças'", "Invoices list view - view option, invoices (PSA)/ cross charges (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339288L)]
    public class mPCID_P66578 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This version (…288) is lower than the one on the class above (…291), so this entry
            // runs first even though its content ID 66578 is higher.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66578", "BRA", "5", "N'Status'", "null", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339292L)]
    public class mPCID_P66579 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66579", "BRA", "5", "N'Entidade de faturamento'", "N'Estrutura de custos'", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339289L)]
    public class mPCID_P66580 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66580", "BRA", "5", "N'Valor'", "null", "Invoice listview header for the total invoice/credit note amount"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339293L)]
    public class mPCID_P66581 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66581", "BRA", "5", "N'Atualizada'", "null", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339296L)]
    public class mPCID_P66582 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Each legend status name, from content IDs 66582 to 66591, comes from its own
            // migration. Adding a status means adding a class with a new ID and version rather
            // than extending a list.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66582", "BRA", "20", "N'Aprovada'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339294L)]
    public class mPCID_P66583 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66583", "BRA", "20", "N'Arquivada'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339297L)]
    public class mPCID_P66584 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66584", "BRA", "20", "N'Confirmada'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339295L)]
    public class mPCID_P66585 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66585", "BRA", "20", "N'Creditada'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339298L)]
    public class mPCID_P66586 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66586", "BRA", "20", "N'Rascunho'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339299L)]
    public class mPCID_P66587 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66587", "BRA", "20", "N'Paga'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339314L)]
    public class mPCID_P66588 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Version …314 sorts after all the …30x versions and …310, so 66588 runs after 66609
            // (…310) and before 66590 (…315), away from its neighbours in this file.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66588", "BRA", "20", "N'Parcialmente paga'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339300L)]
    public class mPCID_P66589 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66589", "BRA", "20", "N'Aprovação pendente'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339315L)]
    public class mPCID_P66590 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66590", "BRA", "20", "N'Segunda aprovação pendente'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339301L)]
    public class mPCID_P66591 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66591", "BRA", "20", "N'Enviada'", "null", "Invoices list view - status names in legend"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339316L)]
    public class mPCID_P66592 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66592", "BRA", "5", "N'Tipo'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339302L)]
    public class mPCID_P66593 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66593", "BRA", "5", "N'Prioridade'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339317L)]
    public class mPCID_P66594 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66594", "BRA", "5", "N'Descrição resumida'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339303L)]
    public class mPCID_P66595 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66595", "BRA", "5", "N'Atribuição'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339318L)]
    public class mPCID_P66596 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66596", "BRA", "5", "N'Status'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339304L)]
    public class mPCID_P66597 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Both text arguments here are the same word. A second N literal is passed instead of
            // null, so this content ID gets an explicit alternative that matches its main text.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66597", "BRA", "5", "N'Cliente'", "N'Cliente'", "Request list view > column heading,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339319L)]
    public class mPCID_P66598 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66598", "BRA", "5", "N'Data de emissão'", "null", "Request list view > column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339305L)]
    public class mPCID_P66599 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66599", "BRA", "7", "N'Solicitação'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339320L)]
    public class mPCID_P66600 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66600", "BRA", "7", "N'Atribuição'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339306L)]
    public class mPCID_P66601 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66601", "BRA", "7", "N'Status'", "null", "Request list view > search option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339321L)]
    public class mPCID_P66602 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66602", "BRA", "7", "N'Cliente'", "N'Cliente'", "Request list view > search option,  ÿxÿ = Customer (PSA) / Client (PPM)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339307L)]
    public class mPCID_P66603 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66603", "BRA", "20", "N'Crítica'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339322L)]
    public class mPCID_P66604 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66604", "BRA", "20", "N'Alta'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339308L)]
    public class mPCID_P66605 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66605", "BRA", "20", "N'Média'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339323L)]
    public class mPCID_P66606 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66606", "BRA", "20", "N'Baixa'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339309L)]
    public class mPCID_P66607 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66607", "BRA", "20", "N'Prioridade personalizada'", "null", "Request list view > legend item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339324L)]
    public class mPCID_P66608 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66608", "BRA", "7", "N'Todas as solicitações'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339310L)]
    public class mPCID_P66609 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66609", "BRA", "7", "N'Minhas solicitações'", "null", "Request list view > view option"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339325L)]
    public class mPCID_P66610 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This is the highest version of the second batch (…325), so it runs after every other
            // entry dated in that batch, even though entries follow it in the file.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66610", "BRA", "5", "N'Data da fatura'", "N'Data da cobrança'", "Invoice list view > column header  ÿxÿ = Invoice (PSA)/Cross charge (ITD)"));
        }
    }

    /// <summary>
    /// A third batch starts here at …669, but 66612 below has the lower …657 and runs first. The
    /// full order of this batch is 66612, 66611, 66614, 66616, 66618, 66620, 66613, 66615, 66617,
    /// 66619.
    /// </summary>
    [Tags("CPScript")]
    [Migration(20220519120117669L)]
    public class mPCID_P66611 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66611", "BRA", "10", "N'Atividades'", "null", "Time sheet > Task list header"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117657L)]
    public class mPCID_P66612 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66612", "BRA", "9", "N'Tarefas ativas'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117680L)]
    public class mPCID_P66613 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66613", "BRA", "9", "N'Tarefas concluídas'", "null", "Time sheet > task list > regular task > filter menu item"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117670L)]
    public class mPCID_P66614 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66614", "BRA", "17", "N'Localizar atividade'", "null", "Time sheet > Task list  > search box placeholder text"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117681L)]
    public class mPCID_P66615 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The display rule in this description is not applied by this migration. Up only
            // passes the text and its description to the template, like every other entry.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66615", "BRA", "9", "N'Tempo não relacionado aos projetos'", "null", "Time sheet > Task list  > non-project task (if task description is empty, will display at second row)"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117671L)]
    public class mPCID_P66616 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66616", "BRA", "7", "N'Solicitações'", "null", "Time sheet > display options"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117682L)]
    public class mPCID_P66617 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66617", "BRA", "3", "N'Hoje'", "null", "Time sheet > button on calendar to move to current date"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117672L)]
    public class mPCID_P66618 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66618", "BRA", "4", "N'Painel Detalhes'", "null", "Time sheet > toggle switch to display Details panel"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117683L)]
    public class mPCID_P66619 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The description argument is an empty string here, unlike every other entry, and the
            // fourth argument 23 appears nowhere else. All seven arguments are still supplied, so
            // the template's placeholder indices stay aligned.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66619", "BRA", "23", "N'Planilha de tempo'", "null", ""));
        }
    }

    [Tags("CPScript")]
    [Migration(20220519120117673L)]
    public class mPCID_P66620 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // This is the last class in the file, but its version …673 sorts before 66613 to 66619
            // (…680 to …683), so it is not the last migration of this batch to run.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66620", "BRA", "3", "N'Ocultar atividades'", "null", "Time sheet > toggle to show/hide panel"));
        }
    }
}
