/*
 * Re-applies the embedded TransferTimeExpenses.sql, the same resource migration 20210727170431100
 * runs, so editing that file changes what both versions execute on a fresh database.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220927104318467)]
	public class m20220927104318467CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("TransferTimeExpenses.sql");
		}
	}
}
