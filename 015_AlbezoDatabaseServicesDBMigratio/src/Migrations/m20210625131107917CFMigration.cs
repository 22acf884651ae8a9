/*
 * Applies the embedded SQL script Invoice_CommitCreditNote.sql as one FluentMigrator migration,
 * tagged CPCode and ordered among the others by its version number.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20210625131107917)]
	public class m20210625131107917CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("Invoice_CommitCreditNote.sql");
		}
	}
}
