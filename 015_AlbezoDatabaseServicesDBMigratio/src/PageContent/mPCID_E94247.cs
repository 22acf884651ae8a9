/*
 * Builds SQL from MigrationHelper.PageContentTemplate with String.Format and executes it, as a
 * CPScript-tagged migration whose Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20210816160028529)]
	public class mPCID_E94247 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The arguments fill the template by index. The text values are N'' literals, so any
			// apostrophe inside them must be doubled.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 94247, "USA", 214, "N'This ÿxÿ has been <strong>approved</strong> for archiving.'", "N'This ÿxÿ has been <strong>approved</strong> for archiving.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
}
