/*
 * Formats MigrationHelper.PageContentTemplate with this entry's values and executes the SQL under
 * the CPScript tag, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20210816160028522)]
	public class mPCID_E94248 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Its version is the lowest of the four archiving entries, so it runs before E94298,
			// E94247 and E94284 whatever their names.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 94248, "USA", 214, "N'This ÿxÿ <strong>passed validation</strong> for archiving.'", "N'This ÿxÿ <strong>passed validation</strong> for archiving.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
}
