/*
 * Executes SQL built from MigrationHelper.PageContentTemplate for entry E 99259 under the CPScript
 * tag, and Down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20220927173333001)]
	public class mPCID_E99259 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// It runs after E99262 and before E99258, because its version falls between theirs.
			// The bare null sends NULL to the sixth slot.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 99259, "USA", 14, "N'Warning: this product contains confidential information and trade secrets of Albezo Canada ULC. Use, disclosure, or reproduction is prohibited without the prior express written permission of Albezo Canada ULC.'", "null", "Enterprise Home Page. About dialog"));
		}
	}
}
