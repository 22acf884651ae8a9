/*
 * Applies the embedded PND_WorkingDaysConversionDay.sql and then GetProjectFiscalData.sql, in that
 * order. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220228091029437)]
	public class m20220228091029437CPCode_CPC_2022_00107 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("PND_WorkingDaysConversionDay.sql");
			Execute.EmbeddedScript("GetProjectFiscalData.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
