/*
 * Adds BRA page-content labels P66162 to P66189 for the contract profile cards, the budget profile
 * general card and further bell-icon notifications. The contract profile cards are billing roles
 * and rates, fixed fees, time and expense, and contract limits. Every class has the same shape: an
 * empty Down, and an Up that fills MigrationHelper.PageContentTemplate with the prefix, id, BRA, a
 * numeric code, the label, a second wording or null, and an English description, then executes the
 * SQL. All versions begin 20210629152560, and their suffixes alternate between two runs, so the
 * order of application differs from the order of ids.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// 2021.2 Phase 2 release
    /// Page content data to set up new Portuguese (Brazil) language pack labels
    /// for the contract and budget profiles and for notifications.
    /// </summary>
    #region Contract Profile labels DBmigration
    [Tags("CPScript"), MigrationAttribute(20210629152560088)]
    public class mPCID_P66162 : Migration
    {

        /// <summary>
        /// Down has no body, so a rollback past version ...088 executes nothing and leaves the
        /// P66162 row. The same holds for every Down in this file.
        /// </summary>
        public override void Down()
        {
        }

        public override void Up()
        {
            // The sixth argument gives a second wording for the same id, tipos de executantes
            // versus níveis de staff. Classes with only one wording pass the bare word null here
            // instead.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66162", "BRA", "23", "N'Tipos de executantes e taxas'", "N'Níveis de staff e taxas'", "Contract profile - Billing Roles and Rates card - card title"));
        }
    }
    /// <summary>
    /// Suffix ...098 comes after the ...088 to ...091 block and after mPCID_P66148 (...097) from
    /// the language pack file. As a result, P66148 is applied between P66168 and P66163.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210629152560098)]
    public class mPCID_P66163 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66163", "BRA", "9", "N'Tipo de executante padrão:'", "N'Nível de staff padrão:'", "Contract profile - Billing Roles and Rates card - field label"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560089)]
    public class mPCID_P66164 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66164", "BRA", "18", "N'Informações de taxas de faturamento'", "N'Informações de taxas de cobrança'", "Contract profile - Billing Roles and Rates card - section title"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560099)]
    public class mPCID_P66165 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The ÿxÿ marker is sent as literal text inside the label. Going by the description,
            // it marks where a percentage such as 5.00 appears, and the stored text keeps the %
            // sign after it.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66165", "BRA", "9", "N'Incluir horas extras: ÿxÿ%'", "null", "Contract profile - Billing Roles and Rates card - field label (ex. Include overtime: 5.00%)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560090)]
    public class mPCID_P66166 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66166", "BRA", "5", "N'Tem agendamentos'", "null", "Contract profile fixed fees card column heading (was Show schedules)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560100)]
    public class mPCID_P66167 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Notification subjects carry their <b> markup inside the N'' literal, so the bold
            // part is stored with the label rather than added by this code.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66167", "BRA", "13", "N'Você tem <b>solicitações abertas</b> atribuídas a você'", "null", "Notification subject for Open Request.  To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560091)]
    public class mPCID_P66168 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66168", "BRA", "13", "N'Você tem <b>relatórios de despesas aprovados</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    /// <summary>
    /// Suffix ...111 starts the upper run (...111 to ...119), which alternates with the lower run
    /// (...101 to ...110). For example, P66169 (...111) is applied after P66188 (...110) even
    /// though its id is lower.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210629152560111)]
    public class mPCID_P66169 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66169", "BRA", "13", "N'Você tem <b>solicitações de acesso a itens de conhecimento para aprovar</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560101)]
    public class mPCID_P66170 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66170", "BRA", "13", "N'Você tem <b>solicitações rejeitadas</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560112)]
    public class mPCID_P66171 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66171", "BRA", "13", "N'Você tem <b>documentos de suporte para aprovar</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560102)]
    public class mPCID_P66172 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66172", "BRA", "13", "N'Você tem <b>despesas para serem adicionadas a um relatório de despesas</b>'", "null", "Notification: To be displayed in new notification list (bell icon)."));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560113)]
    public class mPCID_P66173 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The time and expense card labels run through P66181. Within that group the fourth
            // value is 18 for the card title and section labels, 9 for the field labels and 25 for
            // the two notes.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66173", "BRA", "18", "N'Tempo e despesas'", "null", "Card title ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560103)]
    public class mPCID_P66174 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Field labels end with a colon inside the literal, so the colon is stored with the
            // text rather than added at display time by this code.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66174", "BRA", "9", "N'Aprovador de tempo:'", "null", "Field label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560114)]
    public class mPCID_P66175 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66175", "BRA", "9", "N'Aprovador do aprovador de despesas:'", "null", "Field label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560104)]
    public class mPCID_P66176 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66176", "BRA", "18", "N'Tempo'", "null", "Section label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560115)]
    public class mPCID_P66177 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66177", "BRA", "18", "N'Despesas'", "null", "Section label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560105)]
    public class mPCID_P66178 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66178", "BRA", "9", "N'Limite de aprovação de despesas:'", "null", "Field label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560116)]
    public class mPCID_P66179 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66179", "BRA", "9", "N'Usar conta CG de despesas de:'", "null", "Field label  ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560106)]
    public class mPCID_P66180 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Both notes have no second wording and contain no single quote, so the N'' literal
            // needs no escaping.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66180", "BRA", "25", "N'Nota: o aprovador secundário aprova os registros do aprovador primário'", "null", "Note   ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560117)]
    public class mPCID_P66181 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66181", "BRA", "25", "N'Nota: as despesas que excedem o limite de aprovação são encaminhadas para o aprovador de despesas do contrato'", "null", "Note   ( contract profile , time & expense card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560107)]
    public class mPCID_P66182 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The descriptions switch to the budget profile general card from here to P66185. The
            // migration shape is unchanged, with only the id, the fourth value, the text and the
            // description varying.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66182", "BRA", "9", "N'Nome do orçamento:'", "null", "Field label  ( budget profile , general card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560118)]
    public class mPCID_P66183 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66183", "BRA", "9", "N'Moeda do orçamento:'", "null", "Field label ( budget profile , general card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560108)]
    public class mPCID_P66184 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66184", "BRA", "9", "N'Período fiscal:'", "null", "Field label ( budget profile , general card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560119)]
    public class mPCID_P66185 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66185", "BRA", "18", "N'Substituir valores anteriores por valores efetivos'", "null", "Section label  ( budget profile , general card)"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560109)]
    public class mPCID_P66186 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The contract limits card begins here. The three limit labels that follow each carry
            // a faturamento wording and a cobrança wording, the same pairing used for P66164.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66186", "BRA", "23", "N'Limites do contrato'", "null", "Contract profile contract limits card title"));
        }
    }
    /// <summary>
    /// Suffix ...127 is above every earlier suffix in the file, so P66187 is applied after P66185
    /// (...119) and after P66188 (...110), even though P66188 follows it in id order.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210629152560127)]
    public class mPCID_P66187 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // The first wording is the faturamento form and the second the cobrança form. Both are
            // passed as separate N'' literals, so neither depends on the other being present.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66187", "BRA", "9", "N'Valor de faturamento de todos os itens:'", "N'Valor de cobrança de todos os itens:'", "Contract profile contract limits label - all items limit amount"));
        }
    }
    [Tags("CPScript"), MigrationAttribute(20210629152560110)]
    public class mPCID_P66188 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66188", "BRA", "9", "N'Valor de faturamento do tempo:'", "N'Valor de cobrança do tempo:'", "Contract profile contract limits label - time limit amount"));
        }
    }
    /// <summary>
    /// Version ...128 is the highest in all three files, so on a fresh database this is the last
    /// label to be applied.
    /// </summary>
    [Tags("CPScript"), MigrationAttribute(20210629152560128)]
    public class mPCID_P66189 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            // Like the other limit labels, it is written for the BRA code only, and its Down is
            // empty, so a rollback does not remove it.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66189", "BRA", "9", "N'Valor de faturamento das despesas:'", "N'Valor de cobrança das despesas:'", "Contract profile contract limits label - expenses limit amount"));
        }
    }
    #endregion
}
