/*
 * Executes one SQL statement built from MigrationHelper.PageContentTemplate, as a CPScript-tagged
 * migration that cannot be migrated down.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20210816160028530)]
	public class mPCID_E94284 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// E and 94284 repeat the class name. The ÿxÿ token stays literal, and the unquoted
			// last argument explains what it stands for.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 94284, "USA", 214, "N'This ÿxÿ has been <strong>rejected</strong> for archiving.'", "N'This ÿxÿ has been <strong>rejected</strong> for archiving.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
}
