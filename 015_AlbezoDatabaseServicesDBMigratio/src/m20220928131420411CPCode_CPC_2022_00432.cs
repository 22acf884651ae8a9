/*
 * Runs GetResourcesCentralTimeExpense.sql again, the same embedded resource as migration
 * 20220720171420421. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220928131420411)]
	public class m20220928131420411CPCode_CPC_2022_00432 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("GetResourcesCentralTimeExpense.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
