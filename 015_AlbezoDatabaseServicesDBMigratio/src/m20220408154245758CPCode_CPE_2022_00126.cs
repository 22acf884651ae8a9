/*
 * Applies three embedded scripts in order: GetContractSummary.sql, GetCustomerSummary.sql and
 * GetOpportunitySummary.sql. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220408154245758)]
	public class m20220408154245758CPCode_CPE_2022_00126 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("GetContractSummary.sql");
			Execute.EmbeddedScript("GetCustomerSummary.sql");
			Execute.EmbeddedScript("GetOpportunitySummary.sql");

		}

		#endregion
	} //Migration Class
} //Namespace
