/*
 * Executes SQL built from MigrationHelper.PageContentTemplate for entry E 96052, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20220118150124321)]
	public class mPCID_E96052 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// N'' marks the text as a Unicode literal, so the ÿ characters are not lost to a code
			// page.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 96052, "USA", 209, "N'Primary ÿxÿ:'", "N'Primary ÿxÿ:'", "Contract/Initiative profile. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
}
