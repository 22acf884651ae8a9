/*
 * Applies the embedded FinAnnSummary_ToDateTwo.sql and then ExpenseReportStatusHistory.sql, in
 * order. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220307150449043)]
	public class m20220307150449043CPCode_CPC_2022_00124 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("FinAnnSummary_ToDateTwo.sql");
			Execute.EmbeddedScript("ExpenseReportStatusHistory.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
