/*
 * Applies the embedded script GetResourcesCentralTimeExpense.sql as a CPCode-tagged migration
 * whose Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html
	[Tags("CPCode")]
	[Migration(20220810123959670)]
	public class m20220810123959670CFMigration : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Migration 20221024173243687 runs this resource again.
			Execute.EmbeddedScript("GetResourcesCentralTimeExpense.sql");
		}
	}
}
