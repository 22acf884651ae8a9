/*
 * Executes SQL built from MigrationHelper.PageContentTemplate for entry E 99258 under the CPScript
 * tag, and migrating down throws.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	// To read more about Fluent Migrator, visit https://fluentmigrator.github.io/articles/index.html

	[Tags("CPScript")]
	[Migration(20220927173333003)]
	public class mPCID_E99258 : FluentMigrator.Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Its version ends in 003, so it runs after E99259, which ends in 001, even though
			// both share one description. The text embeds a <br> tag, any apostrophe added to it
			// must be doubled, and the sixth slot gets NULL.
			Execute.Sql(String.Format(MigrationHelper.PageContentTemplate, "E", 99258, "USA", 14, "N'US GOVERNMENT RIGHTS<br> Use, duplication, or disclosure by the U.S. Government is subject to restrictions as set forth in Albezo Canada ULC license agreement and as provided in DFARS 227.7202-1(a) and 227.7202-3(a) (1995), DFARS 252.227-7013(c)(1)(ii)(OCT 1988), FAR 12.212(a) (1995), FAR 52.227-19, or FAR 52.227-14(ALT III), as applicable.'", "null", "Enterprise Home Page. About dialog"));
		}
	}
}
