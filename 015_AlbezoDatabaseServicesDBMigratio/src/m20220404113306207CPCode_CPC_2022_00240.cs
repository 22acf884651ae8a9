/*
 * Runs the embedded DeleteProject.sql script. Down throws NotImplementedException, so the change
 * cannot be undone here.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220404113306207)]
	public class m20220404113306207CPCode_CPC_2022_00240 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("DeleteProject.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
