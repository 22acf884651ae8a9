/*
 * Four forward-only FluentMigrator migrations, each filling MigrationHelper.PageContentTemplate
 * with one NL/NLD page-content text and queuing the result as raw SQL. The runner orders them by
 * the Migration version, not by the class number: mPCID_NL66579 (version ending 313) runs first,
 * then mPCID_NL66578 (327), 66580 (328) and 66581 (335).
 */
using FluentMigrator;
using FluentMigrator.Expressions;
using System;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    [Tags("CPScript")]
    [Migration(20220324132339327)]
    public class mPCID_NL66578 : Migration
    {
        /// <summary>
        /// Any rollback that reaches this version ends in NotSupportedException, and Down undoes
        /// nothing.
        /// </summary>
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            // string.Format puts argument n wherever {n} appears in the template: {0}=NL,
            // {1}=66578, {2}=NLD, {3}=5, {4}=N'Status', {5}=null, {6}=the description.
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66578", "NLD", "5", "N'Status'", "null", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339313)]
    public class mPCID_NL66579 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66579", "NLD", "5", "N'Factureringsafdeling'", "N'Kostenstructuur'", "Invoices list view - column heading"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339328)]
    public class mPCID_NL66580 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66580", "NLD", "5", "N'Bedrag'", "null", "Invoice listview header for the total invoice/credit note amount"));
        }
    }

    [Tags("CPScript")]
    [Migration(20220324132339335)]
    public class mPCID_NL66581 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }
        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "NL", "66581", "NLD", "5", "N'Bijgewerkt'", "null", "Invoices list view - column heading"));
        }
    }
}
