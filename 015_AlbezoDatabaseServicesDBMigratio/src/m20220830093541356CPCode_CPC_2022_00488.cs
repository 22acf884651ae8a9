/*
 * Runs the embedded TransferTimeExpenses.sql script. Down throws NotImplementedException.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220830093541356)]
	public class m20220830093541356CPCode_CPC_2022_00488 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("TransferTimeExpenses.sql");
		}
	} //Migration Class
} //Namespace
