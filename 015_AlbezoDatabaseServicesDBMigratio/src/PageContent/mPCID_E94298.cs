/*
 * Executes one SQL statement built from MigrationHelper.PageContentTemplate under the CPScript
 * tag, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20210816160028523)]
	public class mPCID_E94298 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Both text arguments carry the same wording, while in E98931, E99258 and E99259 the
			// second one is the bare SQL keyword null.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 94298, "USA", 214, "N'This ÿxÿ <strong>failed validation</strong> for archiving.'", "N'This ÿxÿ <strong>failed validation</strong> for archiving.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
}
