/*
 * Runs the embedded GetResourcesCentralTimeExpense.sql. Migration 20220928131420411 executes the
 * same resource name. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220720171420421)]
	public class m20220720171420421CPCode_CPC_2022_00432 : Migration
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
